' Routes pending alerts to email, SMS and pop-up channels according to per-source settings, marks
' the delivered alerts acknowledged in the alerts table, and sends visitor badges to cached badge
' printer objects. ProcessAlert sorts each alert by its configured alert type, looks up recipients
' once per source, sends, then updates the delivered alerts inside one transaction.
' DispatchVisitorBadgePrinting reads a door's printer as serialized PageSettings XML through
' DeSerializePrinterSettings, builds its data query from the badge layout or
' SQL_DefaultBadgePrintingQuery, and runs it on a shared printer list under a lock. Errors from
' both paths go to AddToAppSpecificDatabaseLog, which filters by per-source log levels.
Imports System.ServiceModel

Imports Ralvaria.DatabaseSync
Imports System.Text
Imports System.Xml.Serialization
Imports System.IO
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Utilities
Imports Ralvaria.RFID
Imports System.ServiceModel.Description
Imports System.ServiceModel.Web
Imports Ralvaria.Alerts
Imports Ralvaria.Models
Imports System.Messaging
Imports System.Data.SQLite
Imports System.Drawing.Printing
Imports System.Data.Common
Imports Ralvaria.Email
Imports XPressReports
Imports XPressEntry
Imports Ralvaria.Alerts.modAlerts
Imports XPressEntryServicesHost.Interfaces.Services

Partial Public Module modXpressEntry


#Region "Ginormous Declarations"

    ''' <summary>
    ''' Delivers one batch of alerts in three passes (email queue, SMS, pop-up), then acknowledges
    ''' every alert that a pass reported as delivered. Any exception is logged here and not
    ''' rethrown, so callers never see a failure.
    ''' </summary>
    Public Sub ProcessAlert(lstAlert As List(Of AlertData), iQueueCount As Integer)
        Try


            ' A null or empty batch does nothing: no recipient lookups and no database connection.
            If lstAlert Is Nothing OrElse lstAlert.Count <= 0 Then Return

            Dim sErr As String = ""


            ' Per-channel work lists. An alert can sit in several of them at once, and
            ' lstProcessed gathers whatever must be acknowledged at the end.
            Dim lstLogAlerts As New List(Of AlertData)
            Dim lstTextAlerts As New List(Of AlertData)
            Dim lstPopUpAlerts As New List(Of AlertData)
            Dim lstProcessed As New List(Of AlertData)

            ' These flags record which alert sources occur in the batch, so recipient lookups
            ' below run only for sources that actually appear.
            Dim bEmailEDS As Boolean = False
            Dim bEmailMuster As Boolean = False
            Dim bEmailGD As Boolean = False
            Dim bEmailPanic As Boolean = False

            ' -1 is the value the later checks treat as "no delivery wanted".
            Dim iAlertTypeWanted As Integer = -1


            For Each alert In lstAlert
                ' Each source type has its own setting that chooses the delivery channels.
                Select Case alert.alert_source_type
                    Case ALERT_SOURCE_TYPES.RFID_ERROR
                        iAlertTypeWanted = g_Settings.AlertTypeOnRFIDError
                        bEmailGD = True
                    Case ALERT_SOURCE_TYPES.MUSTER_ABANDONMENT
                        iAlertTypeWanted = g_Settings.AlertTypeOnMuster
                        bEmailMuster = True
                    Case ALERT_SOURCE_TYPES.DATAMANAGER_ERROR
                        iAlertTypeWanted = g_Settings.AlertTypeOnDataManagerError
                        bEmailEDS = True
                    Case ALERT_SOURCE_TYPES.PANIC_ALERT
                        iAlertTypeWanted = g_Settings.AlertTypeOnPanic
                        bEmailPanic = True
                End Select


                ' The alert type code picks combinations of channels. 1, 3, 4 and 6 include email,
                ' 0, 3, 5 and 6 include SMS, and 2, 4, 5 and 6 include pop-up. For example, 6 puts
                ' the alert in all three lists, 3 in email and SMS, and 5 in SMS and pop-up.
                If iAlertTypeWanted = 1 Or iAlertTypeWanted = 4 Or iAlertTypeWanted = 3 Or iAlertTypeWanted = 6 Then
                    lstLogAlerts.Add(alert)
                End If

                If iAlertTypeWanted = 0 Or iAlertTypeWanted = 5 Or iAlertTypeWanted = 3 Or iAlertTypeWanted = 6 Then
                    lstTextAlerts.Add(alert)
                End If

                If iAlertTypeWanted = 2 Or iAlertTypeWanted = 5 Or iAlertTypeWanted = 4 Or iAlertTypeWanted = 6 Then
                    lstPopUpAlerts.Add(alert)
                End If


                ' With no delivery wanted, the alert goes straight to the acknowledge list so it
                ' is still marked handled.
                If iAlertTypeWanted = -1 Then
                    lstProcessed.Add(alert)
                End If
            Next


            Dim bAlertProcessed As Boolean = False


            ' Email pass. Alerts are only queued here; the queue counts as success, and the actual
            ' sending happens elsewhere.
            If lstLogAlerts.Count > 0 Then
                Dim lstToEmailEDS As New List(Of KeyValuePair(Of Integer, String))
                Dim lstToEmailMuster As New List(Of KeyValuePair(Of Integer, String))
                Dim lstToEmailGD As New List(Of KeyValuePair(Of Integer, String))
                Dim lstToEmailPanic As New List(Of KeyValuePair(Of Integer, String))
                ' GetAdminEmails fills the supplied list for the given source. Each source is
                ' looked up at most once per batch, however many of its alerts are present.
                If bEmailEDS Then GetAdminEmails(ALERT_SOURCE_TYPES.DATAMANAGER_ERROR, lstToEmailEDS)
                If bEmailMuster Then GetAdminEmails(ALERT_SOURCE_TYPES.MUSTER_ABANDONMENT, lstToEmailMuster)
                If bEmailGD Then GetAdminEmails(ALERT_SOURCE_TYPES.RFID_ERROR, lstToEmailGD)
                If bEmailPanic Then GetAdminEmails(ALERT_SOURCE_TYPES.PANIC_ALERT, lstToEmailPanic)

                For Each logAlert In lstLogAlerts

                    Select Case logAlert.alert_source_type
                        Case ALERT_SOURCE_TYPES.DATAMANAGER_ERROR
                            cEmailAlertQueue.AddtoEmailQueue(lstToEmailEDS, logAlert)
                            bAlertProcessed = True
                        Case ALERT_SOURCE_TYPES.MUSTER_ABANDONMENT
                            cEmailAlertQueue.AddtoEmailQueue(lstToEmailMuster, logAlert)
                            bAlertProcessed = True
                        Case ALERT_SOURCE_TYPES.RFID_ERROR
                            cEmailAlertQueue.AddtoEmailQueue(lstToEmailGD, logAlert)
                            bAlertProcessed = True
                        Case ALERT_SOURCE_TYPES.PANIC_ALERT
                            cEmailAlertQueue.AddtoEmailQueue(lstToEmailPanic, logAlert)
                            bAlertProcessed = True
                    End Select


                    ' An alert that goes through several channels is added once per successful
                    ' channel, so the acknowledge loop may update the same row more than once with
                    ' the same values.
                    If bAlertProcessed Then
                        lstProcessed.Add(logAlert)
                    Else
                        AddToAppSpecificDatabaseLog("Failed to email alert: " & sErr, LOG_TYPE.ERROR, -1)
                    End If
                Next

            End If


            If lstTextAlerts.Count > 0 Then
                'foreach through the text/popup alerts
                'depending, send the alerts to the correct groups
                Dim lstEDSTexts As List(Of String) = Nothing
                Dim lstMusterTexts As List(Of String) = Nothing
                Dim lstGDTexts As List(Of String) = Nothing
                Dim lstPanicTexts As List(Of String) = Nothing
                ' GetAdminPhoneNumbers returns the numbers for a source. A list stays Nothing for
                ' sources absent from the batch, and those sources never reach the Select below.
                If bEmailEDS Then lstEDSTexts = GetAdminPhoneNumbers(ALERT_SOURCE_TYPES.DATAMANAGER_ERROR)
                If bEmailMuster Then lstMusterTexts = GetAdminPhoneNumbers(ALERT_SOURCE_TYPES.MUSTER_ABANDONMENT)
                If bEmailGD Then lstGDTexts = GetAdminPhoneNumbers(ALERT_SOURCE_TYPES.RFID_ERROR)
                If bEmailPanic Then lstPanicTexts = GetAdminPhoneNumbers(ALERT_SOURCE_TYPES.PANIC_ALERT)

                For Each textAlert In lstTextAlerts
                    Select Case textAlert.alert_source_type
                        Case ALERT_SOURCE_TYPES.DATAMANAGER_ERROR
                            ' SendSMSAlertToGroup reports success as its result and fills sErr on
                            ' failure, which is then written to the log.
                            bAlertProcessed = SendSMSAlertToGroup(lstEDSTexts, textAlert, sErr)
                        Case ALERT_SOURCE_TYPES.MUSTER_ABANDONMENT
                            bAlertProcessed = SendSMSAlertToGroup(lstMusterTexts, textAlert, sErr)
                        Case ALERT_SOURCE_TYPES.RFID_ERROR
                            bAlertProcessed = SendSMSAlertToGroup(lstGDTexts, textAlert, sErr)
                        Case ALERT_SOURCE_TYPES.PANIC_ALERT
                            bAlertProcessed = SendSMSAlertToGroup(lstPanicTexts, textAlert, sErr)
                    End Select

                    If bAlertProcessed Then
                        lstProcessed.Add(textAlert)
                    Else
                        AddToAppSpecificDatabaseLog("Failed to send SMS alert: " & sErr, LOG_TYPE.ERROR, -1)
                    End If
                Next
            End If


            If lstPopUpAlerts.Count > 0 Then
                'foreach through pop up alerts
                'depending, send the alerts to the tablets
                For Each popupAlert In lstPopUpAlerts
                    ' Pop-up alerts are sent to the UI one by one, with no recipient lookup.
                    bAlertProcessed = SendPopUpAlertsToUI(popupAlert, sErr)

                    If bAlertProcessed Then
                        lstProcessed.Add(popupAlert)
                    Else
                        AddToAppSpecificDatabaseLog("Failed to send pop up alert: " & sErr, LOG_TYPE.ERROR, -1)
                    End If
                Next
            End If

            'after all of this, mark the alerts processed, acknowledged
            If lstProcessed.Count > 0 Then

                ' Every acknowledgement shares one connection and one transaction, so they are
                ' committed together.
                Dim db As DbConnection = Nothing
                Dim trans As DbTransaction = Nothing
                Dim iRecord As Integer = 0
                Try
                    db = modDatabase.NewDBConnection(modDatabase.g_sConn, -1)
                    db.Open()
                    trans = db.BeginTransaction

                    ' Column names and values are paired by list position, so both lists must be
                    ' added to in the same order.
                    Dim lstCols As New List(Of String)
                    Dim lstVals As New List(Of Object)
                    lstCols.Add("acknowledged_flags")
                    lstVals.Add(True)

                    lstCols.Add("updated_at")
                    ' The update time is the database helper's UTC value, not local time.
                    lstVals.Add(Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert)


                    For Each ack In lstProcessed

                        Dim iRecordUpdated As Integer = -1


                        ' The WHERE clause is built from the alert's id. UpdateRecord returns
                        ' success and reports the changed row count in iRecordUpdated.
                        bAlertProcessed = UpdateRecord(lstCols, lstVals, "alerts", modDatabase.g_sConn, "WHERE id = " & ack.id, iRecordUpdated, db, trans, sErr, False)


                        ' Changed rows are summed across all alerts to decide below whether
                        ' anything is worth committing.
                        iRecord += iRecordUpdated
                        If Not bAlertProcessed Then
                            AddToAppSpecificDatabaseLog("Alert was not acknowledged.  Alert id = " & ack.id & " Error: " & sErr, LOG_TYPE.ERROR, -1)
                        End If

                    Next


                    ' Commits only if at least one row changed. Otherwise the transaction is
                    ' disposed in Finally without a commit.
                    If iRecord > 0 Then
                        trans.Commit()
                    End If


                Catch ex As Exception
                    sErr = ex.Message
                    AddToAppSpecificDatabaseLog("Error acknowledging alerts: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR, -1)
                    ' Any exception during acknowledgement rolls back every update in this batch,
                    ' even the ones that succeeded.
                    If trans IsNot Nothing Then trans.Rollback()
                Finally
                    ' The transaction is disposed before its connection is closed and disposed.
                    If trans IsNot Nothing Then
                        trans.Dispose()
                        trans = Nothing
                    End If
                    If db IsNot Nothing Then
                        If db.State = ConnectionState.Open Then
                            db.Close()
                        End If
                        db.Dispose()
                        db = Nothing
                    End If
                End Try


            End If


        Catch ex As Exception
            ' Catches anything outside the acknowledge block. Alerts not acknowledged by that
            ' point keep their stored flag unchanged.
            AddToAppSpecificDatabaseLog("Error in Alert Processing: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR, -1)
        End Try


    End Sub


    ''' <summary>
    ''' Supported Cultures Lookup list
    ''' </summary>
    ''' <returns>A list of supported cultures</returns>
    Public Function GetSupportedCultureNamesAndInfo() As List(Of KeyValuePair(Of String, String))
        ' Builds a new list on each call: culture names paired with display labels, in a fixed
        ' order.
        Dim retval As New List(Of KeyValuePair(Of String, String))

        retval.Add(New KeyValuePair(Of String, String)("en-US", "English (الإنكليزيةؑ)"))
        retval.Add(New KeyValuePair(Of String, String)("ar-SA", "Arabic (العربية)"))
        retval.Add(New KeyValuePair(Of String, String)("fr", "French"))
        retval.Add(New KeyValuePair(Of String, String)("es", "Spanish"))
        retval.Add(New KeyValuePair(Of String, String)("it-IT", "Italian(Italy)"))
        retval.Add(New KeyValuePair(Of String, String)("ja", "Japanese"))
        retval.Add(New KeyValuePair(Of String, String)("pt", "Portuguese"))
        retval.Add(New KeyValuePair(Of String, String)("de", "German"))
        retval.Add(New KeyValuePair(Of String, String)("zh", "Chinese"))


        Return retval
    End Function


    ''' <summary>
    ''' Finds a user row based on the badge number ('badge_no' in the badges table)
    ''' </summary>
    ''' <param name="sInput"></param>
    ''' <returns>The DataRow associated with the badge_no, or nothing otherwise</returns>
    Public Function FindUserRowFromBadgeNumber(ByVal sInput As String, _
                                      Optional conn As System.Data.Common.DbConnection = Nothing, _
                                      Optional trans As System.Data.Common.DbTransaction = Nothing) As System.Data.DataRow


        ' All spaces are removed before matching, so "12 34" looks up badge_no "1234".
        If sInput.Contains(" ") Then
            sInput = sInput.Replace(" ", "")
        End If

        ' Single quotes are doubled to keep the input inside the SQL string literal, e.g. O'Neil
        ' becomes O''Neil. The LEFT JOINs plus the users.id check keep only badges linked to a
        ' non-deleted user.
        Dim sSQL As String = "SELECT users.id as id, users.*, CAST(pictures.thumbnail as BLOB) as picture, users.id as user_id, badges.id as badge_id, badges.invalid first_name, last_name, badges.invalid " & _
                                                "FROM badges LEFT JOIN users on badges.user_id = users.id LEFT JOIN pictures on pictures.id = users.picture_id " & _
                                                "WHERE users.deleted_at IS NULL and badges.deleted_at IS NULL AND (users.id is not null) AND (badges.badge_no = '" & sInput.Replace("'", "''") & "')"
        Dim dt As System.Data.DataRowCollection
        Dim sErr As String = ""

        dt = GetDataRowsBySQL(sSQL, conn, trans, sErr, -1)

        ' A failed query (Nothing) and an empty result both return Nothing.
        If dt Is Nothing OrElse dt.Count < 1 Then
            Return Nothing
        End If

        ' Only the first matching row is returned if several badges share the number.
        Return dt.Item(0)


    End Function


    ''' <summary>
    ''' Builds the Column Name as generally used as the Message header in a JSON string.
    ''' </summary>
    ''' <param name="dt"></param>
    ''' <returns></returns>
    Public Function BuildHeaderString(dt As DataTable) As String

        ' Produces comma-separated pairs of each column caption with itself plus its index and a
        ' fixed trailing marker character.
        Dim s(dt.Columns.Count - 1) As String
        Dim sHeader As String = String.Empty
        'build the header string
        For I = 0 To dt.Columns.Count - 1
            s(I) = dt.Columns(I).Caption
            ' For columns Name and Age this produces "Name" : "Name0¾","Age" : "Age1¾".
            sHeader &= """" & s(I) & """ : """ & s(I) & I.ToString() & "¾"""

            sHeader &= ","
        Next
        ' Drops the final comma. The table needs at least one column, because with none the
        ' Substring length is -1 and it throws.
        sHeader = sHeader.Substring(0, sHeader.Length - 1)
        Return sHeader
    End Function

    ''' <summary>
    ''' Serializes any object to an XML string with XmlSerializer for type T.
    ''' </summary>
    Public Function SerializePrintObject(Of T)(ps As T) As String
        Dim sBuilder As New StringBuilder
        Try
            Dim xmlSerializer As New XmlSerializer(GetType(T))
            Using writer As New StringWriter(sBuilder)
                xmlSerializer.Serialize(writer, ps)
            End Using
        Catch ex As Exception
        End Try
        ' Exceptions are swallowed, so a failure returns whatever text was written before it,
        ' possibly an empty string.
        Return sBuilder.ToString
    End Function

    ''' <summary>
    ''' Reverses SerializePrintObject for type T and returns Nothing on empty input or on any
    ''' deserialization error.
    ''' </summary>
    Public Function DeSerializePrinterSettings(Of T)(psSerialized As String) As T

        Dim retval As T = Nothing
        Dim sXml As String = psSerialized
        Try
            If Not String.IsNullOrEmpty(sXml) Then
                Dim xmlDeSerializer As New XmlSerializer(GetType(T))

                Using reader As New StringReader(sXml)
                    ' Deserialize returns Object, and it is converted to T on assignment.
                    retval = xmlDeSerializer.Deserialize(reader)
                End Using
            End If
        Catch ex As Exception
        End Try
        ' Callers must check for Nothing, because every failure path ends here with the default
        ' value.
        Return retval
    End Function

    ''' <summary>
    ''' Prints a badge on the printer assigned to a door. The steps run in order: printer settings,
    ''' badge layout and query, then reuse or creation of a cached printer object. Each failure logs
    ''' and returns without printing.
    ''' </summary>
    Public Sub DispatchVisitorBadgePrinting(iBadgeID As Integer, iDoorID As Integer, conn As DbConnection, trans As DbTransaction)


        ' -1 is the "not associated" value for both ids.
        If iBadgeID = -1 Or iDoorID = -1 Then Return 'Unable to print if a badge and printer can't be associated

        Try

            Dim sQuery As String = ""
            Dim sSerializedPrinterSettings As String = ""


            Dim dtPrinter As DataTable = Nothing
            Try
                ' The printer comes from the door's printer_id. This lookup passes Nothing for
                ' connection and transaction, so it does not run in the caller's transaction.
                Dim printerSettingsSQL As String = "SELECT badge_printers.* from doors inner join badge_printers on badge_printers.id = doors.printer_id WHERE doors.id=" & iDoorID
                Dim sErr As String = ""
                dtPrinter = GetDataTableBySQL(printerSettingsSQL, Nothing, Nothing, sErr)


                If dtPrinter Is Nothing OrElse dtPrinter.Rows.Count = 0 Then
                    AddToAppSpecificDatabaseLog("Error getting badge printer settings for door: " & iDoorID, LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
                    Return
                End If

                AddToAppSpecificDatabaseLog("Printing to " & NullToString(dtPrinter.Rows(0).Item("name"), ""), LOG_TYPE.DEBUG, LOG_SOURCE.SERVICE)

                ' The saved printer settings are XML made by serializing a PageSettings object.
                sSerializedPrinterSettings = NullToString(dtPrinter.Rows(0).Item("serialized_printerinfo"), "")


            Catch ex As Exception
                AddToAppSpecificDatabaseLog("Error Getting Printer Settings: " & vbNewLine & GetExceptionText(ex, 25), LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
                Return
            End Try

            ' Missing or blank settings end the dispatch before deserialization is tried.
            If String.IsNullOrWhiteSpace(sSerializedPrinterSettings) Then
                AddToAppSpecificDatabaseLog("Error Deserializing Printer Settings for Door ID: " & iDoorID, LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
                Return
            End If

            Dim ps As PageSettings = Nothing

            Try
                ' A Nothing result is turned into an exception, so it is logged by the same
                ' handler as real deserialization errors.
                ps = DeSerializePrinterSettings(Of PageSettings)(sSerializedPrinterSettings)
                If ps Is Nothing Then Throw New Exception("Is this a valid printer?  Please configure the printer again." & vbNewLine & "Print Settings- " & sSerializedPrinterSettings)
            Catch ex As Exception
                AddToAppSpecificDatabaseLog("Exception Deserializing Printer Settings for Door ID: " & iDoorID & vbNewLine & GetExceptionText(ex, 25), LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
                Return
            End Try


            Dim sSQL As String = ""
            ' The joins go from badge to user, to user profile, to badge layout. These are LEFT
            ' JOINs, so a row still comes back without a layout; its layout fields are then null
            ' and the NullTo helpers below give defaults.
            Dim dtBadgeLayout As DataTable = GetDataTableBySQL("SELECT bl.id as layout_id, bl.badge_data,bl.query_string FROM badges b LEFT JOIN users u on u.id = b.user_id LEFT JOIN user_profiles up on up.id = u.user_profile_id LEFT JOIN badge_layouts bl ON bl.id = up.badge_layout_id WHERE b.id = " & iBadgeID, conn, trans, sSQL)
            Dim iLayoutID As Integer
            Dim sLayout As String = ""


            If dtBadgeLayout Is Nothing OrElse dtBadgeLayout.Rows.Count = 0 Then
                AddToAppSpecificDatabaseLog("Error Getting Badge Layout for Badge ID: " & iBadgeID & vbNewLine & sSQL, LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
                Return
            End If

            ' Null layout fields become -1 or an empty string instead of failing.
            iLayoutID = NullToInteger(dtBadgeLayout.Rows(0).Item("layout_id"), -1)
            sLayout = NullToString(dtBadgeLayout.Rows(0).Item("badge_data"), "")
            sQuery = NullToString(dtBadgeLayout.Rows(0).Item("query_string"), "")


            ' A profile without its own query uses the built-in default query.
            If sQuery = "" Then sQuery = SQL_DefaultBadgePrintingQuery()

            ' Every @badge_id in the query is replaced as plain text by the numeric badge id.
            sQuery = sQuery.Replace("@badge_id", iBadgeID)


            ' The shared printer list is read and changed only under this lock, so concurrent
            ' dispatches cannot both create or replace the same entry.
            SyncLock oRunPrintingLockObject


                'find a BadgePrinting object with the correct layout and print settings
                Dim xBadgePrinter As XPEBadgePrinter = Nothing

                For Each xPrinter In lstBadgePrinters
                    ' A cached printer matches only when both the layout text and the printer name
                    ' are equal to this request's.
                    If xPrinter.BadgeLayout = sLayout And xPrinter.sPrintSettings.PrinterSettings.PrinterName = ps.PrinterSettings.PrinterName Then
                        xBadgePrinter = xPrinter
                        ' A matched printer that is no longer running is closed and replaced by a
                        ' new one at the same list position, so the list never holds two entries
                        ' for the pair.
                        If xBadgePrinter IsNot Nothing AndAlso xBadgePrinter.bRunning = False Then
                            xBadgePrinter.Close()
                            xBadgePrinter = Nothing

                            xBadgePrinter = New XPEBadgePrinter(modDatabase.g_sConn, cDb.GetDbConnNameType(modDatabase.g_iConnType), AddressOf AddToAppSpecificDatabaseLog, sLayout, ps)
                            lstBadgePrinters(lstBadgePrinters.IndexOf(xPrinter)) = xBadgePrinter
                        End If
                        ' The first match ends the search whether it was reused or replaced.
                        AddToAppSpecificDatabaseLog("Exiting XPEBadgePrinter Found for " & ps.PrinterSettings.PrinterName, LOG_TYPE.DEBUG, LOG_SOURCE.SERVICE)
                        Exit For
                    End If
                Next

                'if datamanager is unable to find an object, create one
                If xBadgePrinter Is Nothing Then

                    ' A printer with no match gets a new object for this layout and these
                    ' settings, kept for later dispatches.
                    xBadgePrinter = New XPEBadgePrinter(modDatabase.g_sConn, cDb.GetDbConnNameType(modDatabase.g_iConnType), AddressOf AddToAppSpecificDatabaseLog, sLayout, ps)
                    lstBadgePrinters.Add(xBadgePrinter)
                    AddToAppSpecificDatabaseLog("New XPEBadgePrinter Added for " & ps.PrinterSettings.PrinterName, LOG_TYPE.DEBUG, LOG_SOURCE.SERVICE)
                End If


                'run the print task
                xBadgePrinter.RunPrint(sQuery)

            End SyncLock
        Catch ex As Exception
            ' Exceptions from layout lookup or printing are logged here. Earlier steps return on
            ' their own.
            AddToAppSpecificDatabaseLog(GetExceptionText(ex, 25), LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)

        End Try

    End Sub

    Public Function SQL_DefaultBadgePrintingQuery() As String
        Dim retVal As String = ""


        ' SQL Server uses + concatenation and ISNULL. The other branch uses || and IFNULL.
        If Ralvaria.DatabaseSync.modDatabase.g_iConnType = DB_TYPES.SQLSERVER Then

            ' CONVERT style 106 gives dd mon yyyy and style 108 gives hh:mi:ss, joined by a space
            ' to make one date-time text.
            retVal = "u.id, u.first_name, u.last_name, u.mi, u.employee_no, u.email, u.telephone, u.telephone_cell, u.address_line_1, u.address_line_2, u.address_city, u.state, u.address_zip, u.address_country, u.title," & _
                      " (CONVERT(VARCHAR(11), u.start_date, 106) + ' ' + CONVERT(VARCHAR(10), u.start_date, 108)) as start_date, " & _
                        " (CONVERT(VARCHAR(11), u.end_date, 106) + ' ' + CONVERT(VARCHAR(10), u.end_date, 108)) as end_date, " & _
                         " b.badge_no, bt.name as 'badge_type_name', b.activation_date, b.expiration_date, c.name as 'company_name', c.address as 'company_address_line_1', c.address_2 as 'company_address_line_2', c.city as 'company_city', c.state as 'company_state', c.zip as 'company_zip', c.country as 'company_country', up.name as 'user_profile_name', p.picture, " & _
                         "ISNULL((select h.first_name + ' ' + h.last_name from users h where h.id = u.host_id),'') as host_name "
        Else
            ' Outside SQL Server, start and end dates are returned as stored, without formatting.
            retVal = "u.id, u.first_name, u.last_name, u.mi, u.employee_no, u.email, u.telephone, u.telephone_cell, u.address_line_1, u.address_line_2, u.address_city, u.state, u.address_zip, u.address_country, u.title," & _
                     " u.start_date, u.end_date," & _
                         " b.badge_no, bt.name as 'badge_type_name', b.activation_date, b.expiration_date, c.name as 'company_name', c.address as 'company_address_line_1', c.address_2 as 'company_address_line_2', c.city as 'company_city', c.state as 'company_state', c.zip as 'company_zip', c.country as 'company_country', up.name as 'user_profile_name', p.picture, " & _
                         "IFNULL((select h.first_name || ' ' || h.last_name from users h where h.id = u.host_id),'') as host_name "
        End If

        ' The result is limited to one row, with TOP 1 before the columns on SQL Server and LIMIT
        ' 1 at the end otherwise.
        Return "SELECT " & IIf(modDatabase.g_iConnType = DB_TYPES.SQLSERVER, "TOP 1 ", "") & retVal & _
                        "FROM users u " & _
                        "LEFT JOIN badges b On b.user_id = u.id " & _
                        "LEFT JOIN badge_types bt On bt.id = b.badge_type_id " & _
                        "LEFT JOIN companies c On c.id = u.company_id " & _
                        "LEFT JOIN user_profiles up on up.id = u.user_profile_id " & _
                        "LEFT JOIN pictures p On p.id = u.picture_id " & _
                        "WHERE b.id = @badge_id " & _
                        "And u.deleted_at Is NULL And b.deleted_at Is NULL " & _
                    IIf(Not Ralvaria.DatabaseSync.modDatabase.g_iConnType = DB_TYPES.SQLSERVER, "LIMIT 1 ", "")
    End Function


    ''' <summary>
    ''' Writes a message to the database log unless the configured level for its source is lower
    ''' than the message's type.
    ''' </summary>
    Public Sub AddToAppSpecificDatabaseLog(sMsg As String, Optional iType As LOG_TYPE = LOG_TYPE.INFORMATION, Optional iSource As LOG_SOURCE = LOG_SOURCE.SERVICE)

        ' Before settings are loaded, every message is written without filtering.
        If g_Settings Is Nothing Then
            DatabaseLogger.AddToDatabaseLog(sMsg, iType, iSource)
            Return
        End If

        ' Filtering compares numeric enum values. For example, with a source level of 2, a message
        ' whose type value is 3 is dropped and one with type value 2 is kept. A source that
        ' matches no case is always written.
        Select Case iSource
            Case LOG_SOURCE.DATA_MANAGER
                If g_Settings.LogLevelDataManager < iType Then Return
            Case LOG_SOURCE.DESKTOP
                If g_Settings.LogLevelDesktop < iType Then Return
            Case LOG_SOURCE.HANDHELD
                If g_Settings.LogLevelHandheld < iType Then Return
            Case LOG_SOURCE.RFID
                If g_Settings.LogLevelRFID < iType Then Return
            Case LOG_SOURCE.SERVICE
                If g_Settings.LogLevelService < iType Then Return
            Case LOG_SOURCE.HANDHELD
                DatabaseLogger.AddToDatabaseLog(sMsg, iType, iSource)
                Return
        End Select

        ' Messages that pass the level check are written here.
        DatabaseLogger.AddToDatabaseLog(sMsg, iType, iSource)
    End Sub
#End Region

End Module
