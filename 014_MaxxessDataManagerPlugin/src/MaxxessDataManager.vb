' Synchronises a remote access-control system's departments, doors, access levels, cardholders,
' pictures, badges and access-level assignments into the local tables, and sends local badge-read
' activity back to it. Each Update* method names an API route and a mapping function and hands
' them to UpdateGenericTable. That method fetches the JSON array, maps each object to a model
' record and raises the base class's updated and removed events. Order matters: companies, readers
' and groups must sync before users, group links and badges, because later mappers look up local
' ids in hashtables built from the earlier tables. Settings from SetSettings, the cached
' badge-status table and the shared Wiegand formats live in fields and are used across calls.
Imports Ralvaria.Utilities

Partial Public Class MaxxessDataManager
    Inherits DataManagerBase.cBaseDataManager

    ''' <summary>
    ''' Format for the timestamps this class stores in external_data and sends as a modifyDate
    ''' filter. GetTableLastUpdated reads back values that MapUserData wrote in this same form.
    ''' </summary>
    Private m_sLastTimestampFormat As String = "yyyy-MM-ddTHH:mm:ss"
    ''' <summary>
    ''' API host; AddActivity also uses it as the host for the TCP event feed.
    ''' </summary>
    Private m_sServerIP As String = "localhost"
    Private m_sServerPort As String = ""
    Private m_sUsername As String = ""
    Private m_sPassword As String = ""
    ''' <summary>
    ''' Set from the inverse of the validate_ssl setting in SetSettings.
    ''' </summary>
    Private m_bIgnoreSSLErrors As Boolean = False
    Private m_sAuthToken As String = ""
    ''' <summary>
    ''' Cardholder template names taken from the comma-separated lstTemplateNames setting;
    ''' UpdateUsers refuses to run while this is Nothing or empty.
    ''' </summary>
    Private m_sTemplateList() As String = Nothing
    ''' <summary>
    ''' SetSettings replaces this with 100 when no page_size setting is given.
    ''' </summary>
    Private m_iPageSize As Integer = 10
    ''' <summary>
    ''' Configured custom-field maps, replaced by SetSettings from the settings or with empty
    ''' tables; MapUserData reads each key as a source field and each value as a target.
    ''' </summary>
    Private m_htCustomBadgeFields As New Hashtable
    Private m_htCustomUserFields As New Hashtable
    ''' <summary>
    ''' TCP port that AddActivity sends badge-read events to; SetSettings resets it to 1727 when no
    ''' events_port setting is present.
    ''' </summary>
    Private m_sEventsPort As String = "1727"
    Private m_bNoPictures As Boolean = False
    ''' <summary>
    ''' Wiegand format text used to decode hexadecimal raw badge data in AddActivity.
    ''' </summary>
    Private m_sXPEWiegandFormat As String = ""
    ''' <summary>
    ''' When True, cardholder start and expire dates are synced and then checked when badges are
    ''' mapped.
    ''' </summary>
    Private m_bCardholderExpirationDates As Boolean = True
    ''' <summary>
    ''' When True, cardholders are also fetched from the UDF route and custom fields are mapped.
    ''' </summary>
    Private m_bSyncCardholderUDFs As Boolean = False
    Private m_bUseSSL As Boolean = False
    ''' <summary>
    ''' Cache from badge status value to a (status name, isAllowed) pair, filled by UpdateBadges and
    ''' read by MapBadgeData; Nothing until a fetch succeeds.
    ''' </summary>
    Private m_htBadgeStatuses As Hashtable = Nothing

    Public Sub New()
        MyBase.New()

    End Sub

    Public Overrides Function GetDataManagerType() As DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE
        Return DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE.Maxxess
    End Function

    ''' <summary>
    ''' Copies each known key from ht into the fields. The first group of keys keeps its current
    ''' value when absent. Page size, custom fields, events port, Wiegand formats and the boolean
    ''' options are instead reset to defaults when absent, so a later call with fewer keys leaves no
    ''' stale values for those.
    ''' </summary>
    Public Overrides Sub SetSettings(ht As Hashtable, dbConn As Ralvaria.Utilities.cDb)
        MyBase.SetSettings(ht, dbConn)
        If ht.Contains("server_ip") Then m_sServerIP = ht("server_ip")
        If ht.Contains("port") Then m_sServerPort = ht("port")
        If ht.Contains("username") Then m_sUsername = ht("username")
        If ht.Contains("password") Then m_sPassword = ht("password")
        ' The setting says whether to validate and the field says whether to ignore errors, hence
        ' the negation: validate_ssl True gives m_bIgnoreSSLErrors False.
        If ht.Contains("validate_ssl") Then m_bIgnoreSSLErrors = Not (ht("validate_ssl"))
        If ht.Contains("use_ssl") Then m_bUseSSL = ht("use_ssl")
        ' A value such as "A,,B" splits into three names; the empty middle entry later makes
        ' UpdateUsers stop with a logged error.
        If ht.Contains("lstTemplateNames") AndAlso ht("lstTemplateNames") IsNot "" Then m_sTemplateList = ht("lstTemplateNames").Split(",")

        If ht.ContainsKey("page_size") Then m_iPageSize = ht("page_size") Else m_iPageSize = 100

        If ht.ContainsKey("custom_fields_badges") Then
            m_htCustomBadgeFields = ht("custom_fields_badges")
        Else
            m_htCustomBadgeFields = New Hashtable
        End If

        If ht.ContainsKey("custom_fields_users") Then
            m_htCustomUserFields = ht("custom_fields_users")
        Else
            m_htCustomUserFields = New Hashtable
        End If

        If ht.ContainsKey("events_port") Then
            m_sEventsPort = ht("events_port")
        Else
            m_sEventsPort = "1727"
        End If

        ' Formats supplied with the settings are parsed at once through ReadWiegandFormats.
        ' Otherwise the WF.INI file beside the executable is read as text and left unparsed, and
        ' AddActivity parses it on first use while g_aWF is still Nothing.
        If ht.ContainsKey("wiegand_formats") Then
            m_sXPEWiegandFormat = ht("wiegand_formats")
            Dim sErr As String = ""
            ReadWiegandFormats(m_sXPEWiegandFormat, sErr)
        Else
            m_sXPEWiegandFormat = GetFileContents(GetApplicationExecutablePath() & "WF.INI", "")
        End If

        If ht.ContainsKey("no_pictures") Then
            m_bNoPictures = ht("no_pictures")
        Else
            m_bNoPictures = False
        End If

        If ht.ContainsKey("cardholder_expiration_dates") Then
            m_bCardholderExpirationDates = ht("cardholder_expiration_dates")
        Else
            m_bCardholderExpirationDates = True
        End If

        If ht.ContainsKey("sync_cardholder_udf") Then
            m_bSyncCardholderUDFs = ht("sync_cardholder_udf")
        Else
            m_bSyncCardholderUDFs = False
        End If

        ' Always make sure allowed is in UDFs so we can disable cardholders
        Dim sErr2 = ""
        Dim lstFields As New List(Of String)
        lstFields.Add("allowed")
        ' MapUserData and MapBadgeData both look up Udfs(prefix & "allowed"), which depends on
        ' this call; a failure is only logged and the settings above stay applied.
        If Not UpdateUDFs(sErr2, lstFields, Nothing, Nothing, Nothing) Then
            MyBase.RaiseLoggedEvent("Failed update UDFs: " & sErr2, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        End If
    End Sub

    ''' <summary>
    ''' Opens the setup dialog with the settings hashtable, the database connection and this
    ''' manager's guid, and returns the dialog's result.
    ''' </summary>
    Public Overloads Overrides Function ShowSettingsForm() As DialogResult
        Dim frm As New frmMaxxessDataManagerPlugin
        Return frm.ShowMaxxessDataSetup(m_htSettings, g_dbConn, Me.m_DMGuid)
    End Function

    ''' <summary>
    ''' Turns one local activity into a single BadgeRead event and writes it to the server's events
    ''' port over a raw TCP connection. The badge number, the remote reader address and a status
    ''' code are worked out from local door and reader rows plus the activity's notes. A missing
    ''' door or reader row gives SKIPPED; a row count other than one gives TRANSIENT with sErr set.
    ''' An exception gives PERMANENT_FAILURE, and a completed write gives UPDATED.
    ''' </summary>
    Public Overrides Function AddActivity(obj As Ralvaria.Models.ActivityData, sender As Object, ByRef sErr As String, Optional conn As System.Data.Common.DbConnection = Nothing, Optional trans As System.Data.Common.DbTransaction = Nothing) As Ralvaria.Models.modXPEModelDataTypes.ACTIVITY_RESULT
        MyBase.RaiseLoggedEvent("Entering Activity Processing", Ralvaria.Utilities.Logging.LOG_TYPE.Debug)
        Dim badgeNumber As String = ""
        Try
            Dim bEntry As Boolean = False
            Dim reader_id As String = obj.reader_id
            ' With no door on the activity, the door is found from the reader row; the door is
            ' needed below whenever the activity crosses zones.
            If obj.door_id <= 0 Then
                Dim sReaderFilt As String = "SELECT door_id from readers where id=" & reader_id
                obj.door_id = g_dbConn.ExecuteScalarQuery(sReaderFilt, "", conn, trans, "")
            End If
            Dim sFullURL As String = obj.full_text
            ' raw_badge_data is cut from the activity's full_text query string by ParseURL; a
            ' missing parameter gives an empty string.
            Dim raw_badge_string = ParseURL(sFullURL, "raw_badge_data")
            If g_aWF Is Nothing Then
                Call ReadWiegandFormats(m_sXPEWiegandFormat, sErr)
            End If

            ' Hexadecimal raw data ("0x…") is decoded through the Wiegand formats into facility
            ' code and employee id joined by a hyphen, so facility 12 with id 345 is sent as
            ' "12-345". Any other raw text is sent unchanged.
            If g_aWF IsNot Nothing AndAlso Not String.IsNullOrEmpty(raw_badge_string) Then
                If raw_badge_string.StartsWith("0x") Then
                    Dim aBI = New Ralvaria.Utilities.cWiegandBadgeInput(Ralvaria.Utilities.cWiegandBadgeInput.DATA_SOURCE.eNumberPad, 26, 1, g_aWF)
                    aBI.InterpretRawInput(raw_badge_string)
                    badgeNumber = aBI.FacilityCode & "-" & aBI.EmployeeID
                Else
                    badgeNumber = raw_badge_string
                End If
            End If

            ' With no usable raw data, or no formats loaded, the activity's own badge_no is used.
            If String.IsNullOrEmpty(badgeNumber) Then badgeNumber = obj.badge_no

            ' Only a zone-crossing activity picks a directional reader. If the door's zone_2_id
            ' equals the end zone, it is an entry and the external entry reader is used; otherwise
            ' the exit reader is used. Muster and verify activities always count as entries. With
            ' equal zones the activity's own reader_id is kept.
            If obj.zone_start_id <> obj.zone_end_id Then
                Dim sDoorFilt As String = "SELECT * from doors where id=" & obj.door_id
                Dim dr As DataRowCollection = g_dbConn.GetDataRowsBySQL(sDoorFilt, conn, trans, "")
                If dr Is Nothing Then
                    Return Ralvaria.Models.modXPEModelDataTypes.ACTIVITY_RESULT.SKIPPED
                ElseIf dr.Count <> 1 Then
                    sErr = "Activity invalid doors data."
                    Return Ralvaria.Models.modXPEModelDataTypes.ACTIVITY_RESULT.TRANSIENT
                End If
                bEntry = NullToInteger(dr(0)("zone_2_id"), -1) = obj.zone_end_id
                If bEntry OrElse TypeOf obj Is Ralvaria.Models.MusterActivityData OrElse TypeOf obj Is Ralvaria.Models.VerifyActivityData Then
                    bEntry = True
                    reader_id = NullToString(dr(0)("external_entry_reader_id"), "")
                Else
                    reader_id = NullToString(dr(0)("external_exit_reader_id"), "")
                End If
            End If
            Dim directoryName As String = ""
            ' An empty reader id here means the chosen external entry or exit column was null or
            ' blank on the door row.
            If reader_id = "" Then
                sErr = "Activity invalid door missing reader."
                Return Ralvaria.Models.modXPEModelDataTypes.ACTIVITY_RESULT.TRANSIENT
            End If

            ' Only readers with non-empty external_data can be addressed; that value, with the
            ' prefix removed, becomes the event's address attribute.
            Dim sReaderFilt2 As String = "SELECT * from readers where id=" & reader_id & " and external_data is not null and external_data != ''"
            Dim dr_reader As DataRowCollection = g_dbConn.GetDataRowsBySQL(sReaderFilt2, conn, trans, "")
            If dr_reader Is Nothing Then
                Return Ralvaria.Models.modXPEModelDataTypes.ACTIVITY_RESULT.SKIPPED
            ElseIf dr_reader.Count <> 1 Then
                sErr = "Activity invalid readers data."
                Return Ralvaria.Models.modXPEModelDataTypes.ACTIVITY_RESULT.TRANSIENT
            End If
            directoryName = RemoveDMPrefix(NullToString(dr_reader(0)("external_data"), ""))

            Dim bNewID As Boolean = False
            ' A user with no external_id is unknown to the remote system, and that decides the
            ' denied-status code below.
            If String.IsNullOrEmpty(g_dbConn.GetFieldFromID(obj.user_id, "users", "external_id", "", conn, Nothing, "id", "", True)) Then
                bNewID = True
            End If

            ' Granted activity sends "10", and a denied one for an unknown user sends "12".
            ' Otherwise the upper-cased note is tested in order, first match wins, with "16" as
            ' the fallback. For example, "Card expired" gives "15", but "Access denied - expired"
            ' gives "16" because the ACCESS DENIED prefix test comes first.
            Dim sMaxxessStatus As String = ""
            Dim strNote As String = obj.notes
            If obj.entry_granted Then
                sMaxxessStatus = "10"
            Else
                If bNewID Then
                    sMaxxessStatus = "12"
                Else
                    If strNote.ToUpper.StartsWith("DENY") OrElse strNote.ToUpper.StartsWith("ACCESS DENIED") Then
                        sMaxxessStatus = "16"
                    ElseIf strNote.ToUpper.Contains("EXPIRED") Then
                        sMaxxessStatus = "15"
                    ElseIf strNote.ToUpper.Contains("DISABLED") Then
                        sMaxxessStatus = "16"
                    ElseIf strNote.ToUpper.Contains("FINGERPRINT") Then
                        sMaxxessStatus = "18"
                    ElseIf strNote.ToUpper.Contains("LOST") Then
                        sMaxxessStatus = "12"
                    ElseIf strNote.ToUpper.Contains("INACTIVE") Then
                        sMaxxessStatus = "16"
                    ElseIf strNote.ToUpper.Contains("NOT ACTIVE YET") Then
                        sMaxxessStatus = "17"
                    ElseIf strNote.ToUpper.Contains("NOT AT THIS TIME") Then
                        sMaxxessStatus = "14"
                    ElseIf strNote.ToUpper.Contains("DENY ANTIPASSBACK") Then
                        sMaxxessStatus = "13"
                    ElseIf strNote.ToUpper.Contains("INVALID FACILITY CODE") Then
                        sMaxxessStatus = "16"
                    ElseIf strNote.ToUpper.Contains("STOLEN") Then
                        sMaxxessStatus = "12"
                    Else
                        sMaxxessStatus = "16"
                    End If
                End If
            End If
            ' The placeholders are replaced below; the timestamp is converted to local time and
            ' written as yyyy-MM-dd HH:mm:ss.
            Dim strActivitySend As String = "<EVENTS>" & vbCrLf & "<BadgeRead eventtime='@TIMESTAMP' address='@READER_ADDRESS' badge='@BADGE' status='@STATUS'/>" & vbCrLf & "</EVENTS>" & vbCrLf
            strActivitySend = strActivitySend.Replace("@TIMESTAMP", Format(obj.timestamp.ToLocalTime, "yyyy-MM-dd HH:mm:ss"))

            strActivitySend = strActivitySend.Replace("@READER_ADDRESS", directoryName)
            strActivitySend = strActivitySend.Replace("@BADGE", badgeNumber)
            strActivitySend = strActivitySend.Replace("@STATUS", sMaxxessStatus)

            MyBase.RaiseLoggedEvent("Attempting activity send" & vbCrLf & "Badge #:" & obj.badge_no & vbCrLf & "Reader_id = " & reader_id & ":" & directoryName & vbCrLf & "Direction = " & IIf(bEntry, "Entry", "Exit") & vbCrLf & "User_id = " & obj.user_id & vbCrLf & "Raw:" & strActivitySend, Ralvaria.Utilities.Logging.LOG_TYPE.Information)
            ' The message goes out ASCII-encoded and no reply is read, so a completed Write counts
            ' as success.
            Dim sendData As Byte() = System.Text.Encoding.ASCII.GetBytes(strActivitySend)
            Try
                Using Client As System.Net.Sockets.TcpClient = New System.Net.Sockets.TcpClient()
                    ' Connect throws when the server cannot be reached, and the inner Catch turns
                    ' that into PERMANENT_FAILURE with a fixed message.
                    Client.Connect((m_sServerIP), m_sEventsPort)
                    If Client.Connected = False Then
                        sErr = "Cannot connect to server"
                        Return Ralvaria.Models.modXPEModelDataTypes.ACTIVITY_RESULT.TEMP_FAILURE
                    End If
                    Using stream As System.Net.Sockets.NetworkStream = Client.GetStream()
                        stream.Write(sendData, 0, sendData.Length)
                    End Using
                End Using
            Catch E As Exception
                sErr = "Error sending activity"
                Return Ralvaria.Models.modXPEModelDataTypes.ACTIVITY_RESULT.PERMANENT_FAILURE
            End Try
        Catch ex As Exception
            sErr = "Error adding activity: " & GetExceptionText(ex, 25)
            Return Ralvaria.Models.modXPEModelDataTypes.ACTIVITY_RESULT.PERMANENT_FAILURE
        End Try
        Return Ralvaria.Models.modXPEModelDataTypes.ACTIVITY_RESULT.UPDATED
    End Function

    ''' <summary>
    ''' Returns the value of one query-string parameter. It looks for the name preceded by '&amp;',
    ''' then '?', then '/', and followed by '=', ignoring case. It takes everything up to the next
    ''' '&amp;' or the end of the string. A missing parameter gives an empty string.
    ''' </summary>
    Public Shared Function ParseURL(sURL As String, sSection As String) As String
        Dim sReturn As String = ""
        'Length of returned string will be non including the new section header
        'Does not handle data passed through with & characters like when creating cards with
        'Biometrics.
        Dim StartLoc As Integer = 0
        Dim EndLoc As Integer = 0
        StartLoc = InStr(sURL, "&" & sSection & "=", CompareMethod.Text)
        If StartLoc <= 0 Then
            StartLoc = InStr(sURL, "?" & sSection & "=", CompareMethod.Text)
            If StartLoc <= 0 Then
                StartLoc = InStr(sURL, "/" & sSection & "=", CompareMethod.Text)
            End If
        End If
        If StartLoc > 0 Then
            ' Skips past the separator, the name and '='. Example: in "a?k=12&b=3" with section
            ' "k", "?k=" is found at 2, so StartLoc becomes 2 + 1 + 2 = 5. The next '&' is at 7,
            ' so Mid returns the 2 characters "12".
            StartLoc = StartLoc + (Len(sSection) + 2)
            EndLoc = InStr(StartLoc, sURL, "&", CompareMethod.Text)
            If EndLoc <= 0 Then EndLoc = Len(sURL) + 1
            sReturn = Mid(sURL, StartLoc, EndLoc - StartLoc)
        End If
        Return sReturn
    End Function

    ''' <summary>
    ''' Activity is not pulled from the remote side; this only logs and reports success.
    ''' </summary>
    Public Overrides Function UpdateActivities(sender As Object) As Boolean
        MyBase.RaiseLoggedEvent("Activity Sync Not Implemented", Ralvaria.Utilities.Logging.LOG_TYPE.Information)
        Return True
    End Function

    ''' <summary>
    ''' Incremental sync: runs the shared steps in partial mode, which limits the user fetch to
    ''' records changed since the latest stored modify time. It returns True once run; a failed step
    ''' only stops the steps after it.
    ''' </summary>
    Public Overrides Function UpdatePartialTables(sender As Object) As Boolean
        MyBase.RaiseLoggedEvent("Partial Table Update Begin:  " & Now.ToLongTimeString, Ralvaria.Utilities.Logging.LOG_TYPE.Information)
        Dim bPartial As Boolean = True
        Dim htCompanies As Hashtable = Nothing
        Dim htGroups As Hashtable = Nothing
        RunPartialUpdates(bPartial, htCompanies, htGroups)
        MyBase.RaiseLoggedEvent("Partial Table Update Finish:  " & Now.ToLongTimeString, Ralvaria.Utilities.Logging.LOG_TYPE.Information)
        Return True
    End Function

    ''' <summary>
    ''' Runs companies, readers, groups and group-reader links in that order, each only while every
    ''' earlier step succeeded. In partial mode it then also runs changed users and badges. In full
    ''' mode htCompanies is handed back through ByRef, and htGroups is returned in both modes, for
    ''' UpdateTables' user and group-user steps.
    ''' </summary>
    Private Function RunPartialUpdates(bPartial As Boolean, ByRef htCompanies As Hashtable, ByRef htGroups As Hashtable) As Boolean
        Dim bStatus As Boolean = True
        Dim sErr As String = ""
        If bStatus Then
            bStatus = UpdateCompanies(sErr)
        End If
        ' Companies are mapped by name because MapUserData matches a cardholder's department text
        ' against company names. Partial mode leaves htCompanies Nothing, and UpdateUsers then
        ' loads the map itself.
        If Not bPartial Then
            htCompanies = GetTableMappingsIntoHashTable("companies", "name", False, Nothing, Nothing)
        End If
        If bStatus Then
            bStatus = UpdateReaders(sErr)
        End If
        ' The readers map is built after UpdateReaders, so newly added doors already have local
        ' ids when MapGroupReaderData looks them up.
        Dim htReaders As Hashtable = GetTableMappingsIntoHashTable("readers", "external_id", False, Nothing, Nothing)
        If bStatus Then
            bStatus = UpdateGroups(sErr, Nothing)
        End If
        ' Built after UpdateGroups for the same reason: UpdateGroupsReaders, and later
        ' UpdateGroupsUsers, take each group's local id from it.
        htGroups = GetTableMappingsIntoHashTable("groups", "external_id", False, Nothing, Nothing)
        If bStatus Then
            bStatus = UpdateGroupsReaders(sErr, htGroups, htReaders)
        End If
        If bPartial Then
            Dim lstUsers As New List(Of Ralvaria.Models.BaseData)
            Dim htUsers As New Hashtable
            If bStatus Then
                bStatus = UpdateUsers(sErr, True, htCompanies, lstUsers)
            End If
            ' Badges are refreshed only when the filtered user fetch returned something. The
            ' lookup is then rebuilt from every active synced user in the local table, because
            ' badges can belong to users who did not change. It is keyed by external id without
            ' the prefix to match each badge's personId.
            If bStatus AndAlso lstUsers.Count > 0 Then
                lstUsers.Clear()
                Dim sSQL As String = "Select * from users where external_id Is Not Null AND deleted_at is NULL"
                Dim dr As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, Nothing, Nothing, "")
                If dr IsNot Nothing AndAlso dr.Count > 0 Then
                    For Each iRow As DataRow In dr
                        lstUsers.Add(New Ralvaria.Models.UserData(iRow))
                    Next
                End If
                For Each ud As Ralvaria.Models.UserData In lstUsers
                    htUsers(RemoveDMPrefix(ud.external_id)) = ud
                Next
                bStatus = UpdateBadges(sErr, htUsers, True)
            End If
        End If
        Return bStatus
    End Function

    ''' <summary>
    ''' Full sync. GetStatus must succeed first; otherwise nothing runs and False is returned. After
    ''' the shared steps, all users are fetched and given their local ids. Pictures follow unless
    ''' disabled, then group-user links are rebuilt and badges are synced with removal. Once started
    ''' it returns True, whatever the step results.
    ''' </summary>
    Public Overrides Function UpdateTables(sender As Object) As Boolean
        Dim sErr As String = ""
        If Not GetStatus(sErr) Then
            Return False
        End If

        MyBase.RaiseLoggedEvent("Full Table Update Begin:  " & Now.ToLongTimeString, Ralvaria.Utilities.Logging.LOG_TYPE.Information)

        Dim bStatus As Boolean
        Dim htCompanies As Hashtable = Nothing
        Dim htGroups As Hashtable = Nothing
        bStatus = RunPartialUpdates(False, htCompanies, htGroups)

        'Update users and save them in lstUsers since I need them to look up stuff
        Dim lstUsers As New List(Of Ralvaria.Models.BaseData)
        If bStatus Then
            bStatus = UpdateUsers(sErr, False, htCompanies, lstUsers)
        End If

        ' The users map is keyed by prefixed external id, so each fetched record's id is looked up
        ' with GetExternalIDPrefix() added. This must happen before badges are mapped, because
        ' MapBadgeData copies uData.id into the badge's user_id.
        Dim htUsers As Hashtable = GetTableMappingsIntoHashTable("users", "external_id", False, Nothing, Nothing)
        For Each ud As Ralvaria.Models.UserData In lstUsers
            ud.id = htUsers(GetExternalIDPrefix() & ud.external_id)
        Next
        If Not m_bNoPictures Then
            'Update users Pictures
            If bStatus Then
                bStatus = UpdatePictures(sErr, lstUsers)
            End If
        End If
        'Run the updated groups/cardholder assignments with the list of "All" cardholders
        If bStatus Then
            ' htUsers still holds the prefixed-id map here, which is what MapGroupUserData looks
            ' cardholderId up in.
            bStatus = UpdateGroupsUsers(sErr, htGroups, htUsers)
        End If

        ' The same hashtable is re-keyed by raw remote person id to the full UserData.
        ' MapBadgeData expects this form for its personId lookup and its allowed and expiry
        ' checks.
        htUsers.Clear()
        For Each ud As Ralvaria.Models.UserData In lstUsers
            htUsers(ud.external_id) = ud
        Next
        If bStatus Then
            bStatus = UpdateBadges(sErr, htUsers, False)
        End If

        MyBase.RaiseLoggedEvent("Full Table Update Finish:  " & Now.ToLongTimeString, Ralvaria.Utilities.Logging.LOG_TYPE.Information)
        Return True
    End Function

    ''' <summary>
    ''' Syncs one list on demand. Except for badges, callees get Nothing for their lookup tables and
    ''' build them from the local database themselves. BADGES builds its user lookup here from
    ''' active synced users, keyed by unprefixed external id. Any list not handled returns False.
    ''' </summary>
    Public Overrides Function UpdateSingleTable(sender As Object, listName As DataManagerBase.modDataManagerEnums.LISTS, bPartial As Boolean, ByRef sErr As String, Optional ByRef oPreviousSyncData As Object = Nothing) As Boolean

        Select Case listName
            Case DataManagerBase.modDataManagerEnums.LISTS.BADGES
                Dim htUsers As New Hashtable
                Dim dr As DataRowCollection = g_dbConn.GetDataRowsBySQL("Select * from users where external_id Is Not Null AND deleted_at is NULL", Nothing, Nothing, "")
                If dr IsNot Nothing Then
                    For Each iRow As DataRow In dr
                        Dim ud As New Ralvaria.Models.UserData(iRow)
                        htUsers(RemoveDMPrefix(ud.external_id)) = ud
                    Next
                End If
                Return UpdateBadges(sErr, htUsers, bPartial)
            Case DataManagerBase.modDataManagerEnums.LISTS.COMPANIES
                Return UpdateCompanies(sErr)
            Case DataManagerBase.modDataManagerEnums.LISTS.GROUPS
                Return UpdateGroups(sErr, Nothing)
            Case DataManagerBase.modDataManagerEnums.LISTS.GROUPS_USERS
                Return UpdateGroupsUsers(sErr, Nothing, Nothing)
            Case DataManagerBase.modDataManagerEnums.LISTS.GROUPS_READERS
                Return UpdateGroupsReaders(sErr, Nothing, Nothing)
            Case DataManagerBase.modDataManagerEnums.LISTS.PICTURES
                ' With Nothing, UpdatePictures reads the users that have a stored picture file
                ' name from the local table.
                Return UpdatePictures(sErr, Nothing)
            Case DataManagerBase.modDataManagerEnums.LISTS.READERS
                Return UpdateReaders(sErr)
            Case DataManagerBase.modDataManagerEnums.LISTS.USERS
                Return UpdateUsers(sErr, bPartial, Nothing, Nothing)
            Case Else
                Return False
        End Select

    End Function

    ''' <summary>
    ''' Signatures for the mapping and event callbacks that UpdateGenericTable accepts; a mapper
    ''' returns Nothing to drop an object. The Boolean argument of the lookup-of-BaseData variant is
    ''' always passed False here.
    ''' </summary>
    Public Delegate Function DelegateRecordReconciliation(lstAdded As List(Of Ralvaria.Models.BaseData), lstRemoved As List(Of Ralvaria.Models.BaseData)) As Boolean
    Public Delegate Function BaseDataDelegateMapData(ByVal dr As Newtonsoft.Json.Linq.JObject) As Ralvaria.Models.BaseData
    Public Delegate Function BaseDataLookupTableDelegateMapData(ByVal dr As Newtonsoft.Json.Linq.JObject, ByVal conn As System.Data.Common.DbConnection) As Ralvaria.Models.BaseData
    Public Delegate Function BaseDataLookupHashTableDelegateMapData(ByVal dr As Newtonsoft.Json.Linq.JObject, ByVal ht As Hashtable, ByVal lst As List(Of Ralvaria.Models.BaseData)) As Ralvaria.Models.BaseData
    Public Delegate Function BaseDataLookupHashTableOfBaseDataDelegateMapData(ByVal dr As Newtonsoft.Json.Linq.JObject, ByVal ht As Hashtable, ByVal blarg As Boolean) As Ralvaria.Models.BaseData
    Public Delegate Sub DelegateRecordsUpdated(ByVal lst As List(Of Ralvaria.Models.BaseData))
    Public Delegate Sub DelegateRecordDeleted(ByVal lst As List(Of Ralvaria.Models.BaseData))
    ''' <summary>
    ''' Fetches one route and maps each JSON object with the first non-Nothing mapper among
    ''' mapRelatedDataFunction, mapRelatedHTFunction and mapDataFunction. Results collect in
    ''' lstAllRecords, which a caller may pass in to accumulate across several calls. Only after a
    ''' successful fetch does it work out removals, raise the updated event and run
    ''' FinalDataModificationFunction, whose result becomes the return value. A Nothing array gives
    ''' False; an exception is logged and also gives False.
    ''' </summary>
    Private Function UpdateGenericTable(sAPIRoute As String, sSortBy As String, sFilterBy As String, m_bPagination As Boolean, ByVal sXPETableName As String, ByVal htlookup As Hashtable, ByVal mapDataFunction As BaseDataDelegateMapData,
                                  ByVal mapRelatedHTFunction As BaseDataLookupHashTableDelegateMapData, ByVal mapRelatedDataFunction As BaseDataLookupHashTableOfBaseDataDelegateMapData,
                                  ByVal updatedFunction As DelegateRecordsUpdated, ByVal deletedFunction As DelegateRecordDeleted,
                                  Optional ByVal sWhere As String = "", Optional ByVal aArgs() As String = Nothing,
                                  Optional ByVal lstUDFBadges As List(Of Ralvaria.Models.BaseData) = Nothing,
                                  Optional ByRef lstAllRecords As List(Of Ralvaria.Models.BaseData) = Nothing, Optional FinalDataModificationFunction As DelegateRecordReconciliation = Nothing) As Boolean

        Dim bStatus As Boolean = True
        ' A list passed in by the caller is filled in place; one left at Nothing is replaced with
        ' a fresh list, which ByRef hands back.
        If lstAllRecords Is Nothing Then lstAllRecords = New List(Of Ralvaria.Models.BaseData)
        Dim lstDeletedRecords As List(Of Ralvaria.Models.BaseData) = New List(Of Ralvaria.Models.BaseData)
        Dim conn As System.Data.Common.DbConnection = Nothing
        Try
            Dim jArray As Newtonsoft.Json.Linq.JArray = GetMaxxessAPIData(sAPIRoute, m_bPagination, sSortBy, sFilterBy)
            If jArray Is Nothing Then
                bStatus = False
            Else
                bStatus = True
            End If
            If bStatus Then
                If jArray IsNot Nothing Then
                    ' A database connection is opened only for the lookup-of-BaseData mapper with
                    ' a non-empty array; the Finally block closes and disposes it on every path.
                    If mapRelatedDataFunction IsNot Nothing AndAlso jArray.Count > 0 Then
                        conn = g_dbConn.CreateDbConnection("")
                        conn.Open()
                    End If
                    For Each jObj As Newtonsoft.Json.Linq.JObject In jArray
                        Dim bd As Ralvaria.Models.BaseData = Nothing
                        If mapRelatedDataFunction IsNot Nothing Then

                            bd = mapRelatedDataFunction(jObj, htlookup, False)
                        ElseIf mapRelatedHTFunction IsNot Nothing Then
                            ' Only the users mapper receives the accumulated list, so MapUserData
                            ' can update a record already fetched from an earlier route instead of
                            ' creating a second one.
                            If sXPETableName = "users" Then
                                bd = mapRelatedHTFunction.Invoke(jObj, htlookup, lstAllRecords)
                            Else
                                bd = mapRelatedHTFunction.Invoke(jObj, htlookup, Nothing)
                            End If

                        Else
                            bd = mapDataFunction(jObj)
                        End If
                        If bd IsNot Nothing Then
                            If sXPETableName = "users" Then
                                ' Make sure we don't have duplicates in our list! Since we don't track full data on most requests.
                                ' Hey, we need the full set in case we run again!
                                Dim nIndex As Integer = lstAllRecords.FindIndex(Function(b) b.external_id = bd.external_id)
                                ' A record seen again, for example in both the UDF route and a
                                ' template route, replaces the earlier entry in place, so the list
                                ' keeps one entry per person.
                                If nIndex > -1 Then
                                    lstAllRecords(nIndex) = bd
                                Else
                                    lstAllRecords.Add(bd)
                                End If
                            Else
                                lstAllRecords.Add(bd)
                            End If

                        End If
                    Next
                Else
                    bStatus = False
                End If
            End If

        Catch ex As Exception
            bStatus = False
            MyBase.RaiseLoggedEvent("Error in UpdateGenericTable: " & vbCrLf & GetExceptionText(ex, 25), Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        Finally
            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then conn.Close()
                conn.Dispose()
                conn = Nothing
            End If
        End Try
        If bStatus Then
            ' UDF badges are appended only after a successful fetch, so they take part in both the
            ' removal step and the updated event.
            If sXPETableName = "badges" AndAlso lstUDFBadges IsNot Nothing Then
                'Add UDF badges to the main list lstAllRecords so we can update everything that way.
                For Each bd_udf As Ralvaria.Models.BaseData In lstUDFBadges
                    lstAllRecords.Add(bd_udf)
                Next
            End If
            ' Removal is only worked out when sWhere is empty or a name LIKE filter. Every caller
            ' in this class passes an empty sWhere, so in practice it depends on deletedFunction
            ' being supplied.
            If deletedFunction IsNot Nothing AndAlso (String.IsNullOrEmpty(sWhere) Or sWhere.Contains("name LIKE")) Then
                lstDeletedRecords = GetDeletedRecords(sXPETableName, lstAllRecords, True, Nothing)
                If lstDeletedRecords.Count > 0 Then deletedFunction.Invoke(lstDeletedRecords)
            End If

            'Push updated/changed records
            If lstAllRecords.Count > 0 AndAlso updatedFunction IsNot Nothing Then
                updatedFunction.Invoke(lstAllRecords)
            End If
        End If

        ' FinalDataModificationFunction receives the final list and the removed list; no caller
        ' here supplies one.
        If bStatus AndAlso FinalDataModificationFunction IsNot Nothing Then
            bStatus = FinalDataModificationFunction.Invoke(lstAllRecords, lstDeletedRecords)
        End If

        Return bStatus
    End Function

#Region "Companies"

    ''' <summary>
    ''' Departments map to companies: deptId becomes external_id and deptName the name.
    ''' </summary>
    Private Function MapCompanyData(ByVal jData As Newtonsoft.Json.Linq.JObject) As Ralvaria.Models.CompanyData
        Dim comdata As New Ralvaria.Models.CompanyData
        comdata.external_id = GetJobjectKey(jData, "deptId", "")
        comdata.name = GetJobjectKey(jData, "deptName", "")
        Return comdata
    End Function

    ''' <summary>
    ''' Fetches the full department list, paged, and raises removals; no lookup table is needed.
    ''' </summary>
    Private Function UpdateCompanies(ByRef sErr As String) As Boolean
        Dim sAPIRoute = "/Department?"
        Dim sSortBy = ""
        Dim sFilterBy = ""
        Dim bPagination As Boolean = True
        Dim sTable As String = "companies"
        Dim mapping As New BaseDataDelegateMapData(AddressOf MapCompanyData)
        Dim DRUFunction As New DelegateRecordsUpdated(AddressOf MyBase.RaiseCompaniesUpdated)
        Dim DRDFunction As New DelegateRecordDeleted(AddressOf MyBase.RaiseCompaniesRemoved)
        Return UpdateGenericTable(sAPIRoute, sSortBy, sFilterBy, bPagination, sTable, Nothing, mapping, Nothing, Nothing, DRUFunction, DRDFunction, "")
    End Function

#End Region

    ''' <summary>
    ''' Re-formats any date the runtime can parse into m_sLastTimestampFormat. Text that does not
    ''' parse comes back unchanged, so an empty string stays empty.
    ''' </summary>
    Private Function ParseMaxxessDateTime(sTimeString As String) As String
        Dim dt As Date
        If Date.TryParse(sTimeString, dt) Then
            sTimeString = Format(dt, Me.m_sLastTimestampFormat)
        End If
        Return sTimeString
    End Function

#Region "Users"
    ''' <summary>
    ''' Builds or updates one cardholder record. The record is reused from lstUsers when its
    ''' personId is already there, so the UDF pass and the template passes fill one object. A record
    ''' without personId is discarded.
    ''' </summary>
    Private Function MapUserData(ByVal jFullData As Newtonsoft.Json.Linq.JObject, ByVal htCompanies As Hashtable, ByVal lstUsers As List(Of Ralvaria.Models.BaseData)) As Ralvaria.Models.UserData
        Dim userdata As Ralvaria.Models.UserData = Nothing
        Dim jData As Newtonsoft.Json.Linq.JObject = Nothing
        Dim htUDFs As Hashtable = Nothing

        jData = jFullData

        If jData IsNot Nothing Then
            Dim sUserID As String = GetJobjectKey(jData, "personId", "")


            If lstUsers IsNot Nothing AndAlso lstUsers.Count > 0 Then
                userdata = lstUsers.Find(Function(b) b.external_id = sUserID)
            End If
            If userdata Is Nothing Then
                userdata = New Ralvaria.Models.UserData
            End If

            ' The UDF route wraps person fields in empPersonDTO and lists UDF columns under
            ' udfDTO.udfColumnList, collected here by colName. Objects without the wrapper, as
            ' from the template routes, are read flat and leave htUDFs Nothing, so a reused record
            ' keeps its earlier htCustomFields.
            If m_bSyncCardholderUDFs Then
                If jData.ContainsKey("empPersonDTO") Then
                    jData = jFullData.Item("empPersonDTO")
                    If jData IsNot Nothing Then
                        htUDFs = New Hashtable()
                        Dim jUDFArray As Newtonsoft.Json.Linq.JArray = jFullData("udfDTO").Item("udfColumnList")
                        If jUDFArray.Count > 0 Then
                            For Each jUDF As Newtonsoft.Json.Linq.JObject In jUDFArray
                                htUDFs.Add(jUDF.Item("colName").ToString(), (jUDF.Item("colValue").ToString()))
                            Next
                        End If
                    End If
                End If
            End If

            userdata.external_id = GetJobjectKey(jData, "personId", "")
            userdata.first_name = GetJobjectKey(jData, "firstName", "")
            userdata.last_name = GetJobjectKey(jData, "lastName", "")
            userdata.mi = GetJobjectKey(jData, "middleName", "")
            ' Only a non-empty department is looked up, by name, in htCompanies.
            Dim cmpny = GetJobjectKey(jData, "department", "")
            If cmpny IsNot Nothing AndAlso NullToString(cmpny, "") <> "" Then
                userdata.company_id = htCompanies.Item(cmpny.ToString)
            End If

            ' external_data_2 keeps the picture file name, which UpdatePictures checks before
            ' fetching a picture. external_data keeps the modify time, or the create time when
            ' there is none; GetTableLastUpdated later reads it back for the partial filter.
            userdata.external_data_2 = GetJobjectKey(jData, "pictureFile", "")
            userdata.external_data = GetJobjectKey(jData, "modifyDate", "")
            If String.IsNullOrEmpty(userdata.external_data) Then
                userdata.external_data = GetJobjectKey(jData, "createDate", "")
            End If
            userdata.external_data = ParseMaxxessDateTime(userdata.external_data)

            ' UDFs
            Dim int As Integer = -1
            ' An allowed value of 0 soft-deletes the cardholder by stamping deleted_at with the
            ' current UTC time, and 1 clears it. A missing or non-numeric value leaves int at -1
            ' and deleted_at as it was on a reused record.
            If Not Integer.TryParse(GetJobjectKey(jData, "allowed", ""), int) Then int = -1
            If int = 0 Then
                userdata.deleted_at = ParseMaxxessDateTime(System.DateTime.UtcNow)
            ElseIf int = 1 Then
                userdata.deleted_at = Nothing
            End If

            ' Start and expire dates are copied only when the option is on and the value is
            ' present. MapBadgeData later checks them to mark badges of expired or not-yet-active
            ' cardholders.
            If m_bCardholderExpirationDates Then
                Dim s_start As String = GetJobjectKey(jData, "startDate", "")
                Dim s_end As String = GetJobjectKey(jData, "expireDate", "")
                If s_start <> "" Then userdata.start_date = ParseMaxxessDateTime(s_start)
                If s_end <> "" Then userdata.end_date = ParseMaxxessDateTime(s_end)
            End If


            ' Each configured key names a source: a UDF column when it starts with UDF, or
            ' otherwise a top-level person field. A UDF key's column name is taken from the fifth
            ' character on, so "UDF_Color" reads column "Color". The configured text names the
            ' target: text containing "(UDF" is parsed to a UDF number and stored in htUDFValues,
            ' and anything else is treated as a public field of UserData and set by reflection.
            If m_bSyncCardholderUDFs Then
                If m_htCustomUserFields.Count > 0 AndAlso htUDFs IsNot Nothing Then
                    Dim htUDFValues As New Hashtable
                    ' Reads of Udfs happen under m_oUDFLock, as in MapBadgeData; the allowed flag
                    ' is stored under its own UDF number before the configured fields.
                    SyncLock Me.m_oUDFLock
                        If Udfs.Contains(GetExternalIDPrefix() & "allowed") Then
                            htUDFValues(Udfs(GetExternalIDPrefix() & "allowed")) = int
                        End If
                    End SyncLock
                    Dim ftype As Type = GetType(Ralvaria.Models.UserData)
                    For Each key As String In m_htCustomUserFields.Keys
                        If Not String.IsNullOrWhiteSpace(key) Then
                            Dim sValue As Object = Nothing
                            If key.StartsWith("UDF") Then
                                Dim sKey As String = key.Substring(4)
                                sValue = htUDFs(sKey)
                            Else
                                sValue = GetJobjectKey(jData, key, "")
                            End If
                            If sValue IsNot Nothing Then
                                sValue = sValue.ToString()
                                Dim sUDFText As String = m_htCustomUserFields(key)
                                If sUDFText.Contains("(UDF") Then
                                    Dim sUDFNumber As String = DataManagerBase.cBaseDataManager.ParseUDFText(sUDFText)
                                    If Not String.IsNullOrEmpty(sUDFNumber) Then
                                        Dim iUDFNumber As Integer = -1
                                        ' Integer.TryParse leaves 0 when the parsed text is not a
                                        ' number, so such a value lands under key 0.
                                        Integer.TryParse(sUDFNumber, iUDFNumber)
                                        htUDFValues(iUDFNumber) = sValue
                                    End If
                                Else
                                    Dim field As Reflection.FieldInfo = Nothing
                                    Try
                                        ' An unknown field name yields Nothing, and the value is
                                        ' then skipped.
                                        field = ftype.GetField(sUDFText)
                                    Catch ex As Exception
                                    End Try
                                    If field IsNot Nothing Then field.SetValue(userdata, sValue)
                                End If
                            End If
                        End If
                    Next
                    userdata.htCustomFields = htUDFValues
                End If
            End If
        End If
        ' A record with no external_id is dropped by returning Nothing.
        If String.IsNullOrEmpty(userdata.external_id) Then userdata = Nothing
        Return userdata
    End Function

    ''' <summary>
    ''' Returns the newest stored sField value among active synced rows, plus one second, in
    ''' m_sLastTimestampFormat. For example, a stored maximum ending in 10:15:30 becomes one ending
    ''' in 10:15:31. An empty table, a null maximum or unparseable text gives an empty string, and
    ''' the caller then fetches without a filter.
    ''' </summary>
    Private Function GetTableLastUpdated(sTable As String, sField As String) As String
        Dim sReturn As String = ""
        Dim sql As String = String.Format("SELECT MAX(" & sField & ") as this_value from " & sTable & " where external_id IS NOT NULL AND  deleted_at is NULL AND (" & sField & " IS NOT NULL)")
        Dim dr As DataRowCollection = g_dbConn.GetDataRowsBySQL(sql, Nothing, Nothing, "")
        If dr IsNot Nothing AndAlso dr.Count = 1 Then
            Dim sTimeStamp As String = NullToString(dr(0)(0), "")
            If sTimeStamp <> "" Then
                Dim dt As Date = New Date(1970, 1, 1)
                If Date.TryParse(sTimeStamp, dt) Then
                    dt = dt.AddSeconds(1)
                    sReturn = Format(dt, Me.m_sLastTimestampFormat)
                End If
            End If
        End If
        Return sReturn
    End Function

    ''' <summary>
    ''' Fetches cardholders into lstUsers, from the UDF route when that option is on and then from
    ''' each configured template. It raises removals on a full run and raises the update for
    ''' everything collected. In partial mode the fetch is filtered to records with a modifyDate
    ''' after the latest stored external_data, sorted ascending.
    ''' </summary>
    Private Function UpdateUsers(ByRef sErr As String, bPartial As Boolean, htcompanies As Hashtable, ByRef lstUsers As List(Of Ralvaria.Models.BaseData)) As Boolean
        Dim lstData As List(Of Ralvaria.Models.BaseData) = New List(Of Ralvaria.Models.BaseData)
        Dim bStatus As Boolean = False

        If htcompanies Is Nothing Then htcompanies = GetTableMappingsIntoHashTable("companies", "name", False, Nothing, Nothing)

        Dim sSortBy As String = ""
        Dim sFilterBy As String = ""
        Dim bPagination As Boolean = True

        If bPartial Then
            Dim sTimeStamp As String = GetTableLastUpdated("users", "external_data")
            If Not String.IsNullOrEmpty(sTimeStamp) Then
                sFilterBy = "&filterBy=modifyDate|" & sTimeStamp
                sSortBy = "&sortBy=modifyDate|ASC"
            End If
        End If
        ' Stops with sErr set before any fetch when no template is configured, even if only the
        ' UDF route would be used.
        If m_sTemplateList Is Nothing OrElse m_sTemplateList.Length = 0 Then
            sErr = "No Cardholder Templates assigned"
            Return False
        End If
        If m_bSyncCardholderUDFs Then
            Dim sAPIRoute = "/EmpPersonUDF?"
            bStatus = UpdateGenericTable(sAPIRoute, sSortBy, sFilterBy, bPagination, "users", htcompanies, Nothing, AddressOf MapUserData, Nothing, Nothing, Nothing, "", Nothing, Nothing, lstUsers)
        End If
        ' The template routes are skipped only when both NoPictures and UDF sync are on. In every
        ' other case each template is fetched, and its records merge into the same lstUsers by
        ' external_id.
        If Not m_bNoPictures OrElse m_bSyncCardholderUDFs = False Then
            ' Update user data
            For Each sTemplate As String In m_sTemplateList
                If String.IsNullOrEmpty(sTemplate) Then
                    MyBase.RaiseLoggedEvent("No Cardholder Template Selected. Please check DM Settings.", Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
                    Return False
                End If
                Dim sAPIRoute As String = "/EmpPerson?templateName=" & sTemplate
                bStatus = UpdateGenericTable(sAPIRoute, sSortBy, sFilterBy, bPagination, "users", htcompanies, Nothing, AddressOf MapUserData, Nothing, Nothing, Nothing, "", Nothing, Nothing, lstUsers)
            Next
        End If
        ' Removals are raised only on a full run; a filtered partial fetch does not return every
        ' cardholder.
        If Not bPartial Then
            If bStatus Then
                Dim lstDeletedData As List(Of Ralvaria.Models.BaseData) = GetDeletedRecords("users", lstUsers, True, Nothing)
                If lstDeletedData.Count > 0 Then MyBase.RaiseUsersRemoved(lstDeletedData)
            End If
        End If


        ' The update is raised for whatever records were collected, even when bStatus is False.
        If lstUsers.Count > 0 Then
            MyBase.RaiseUsersUpdated(lstUsers, Nothing)
        End If

        Return bStatus
    End Function
#End Region

    ''' <summary>
    ''' Fetches a picture from EmpPicture/id/{external_id} for each user with a picture file name.
    ''' Pictures are raised in batches of 1000 plus a final remainder, so no more than 1000 are held
    ''' at once. Users whose fetch returns Nothing are skipped, and True is returned once the loop
    ''' ends.
    ''' </summary>
    Private Function UpdatePictures(ByRef sErr As String, lstUsers As List(Of Ralvaria.Models.BaseData)) As Boolean
        If lstUsers Is Nothing Then
            lstUsers = New List(Of Ralvaria.Models.BaseData)
            Dim sSQL As String = "SELECT id,external_id, external_data_2 from users where users.external_id IS NOT NULL and users.external_data_2 IS NOT NULL and users.external_data_2 <> '' and users.deleted_at IS NULL"
            Dim dr As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, Nothing, Nothing, "")
            If dr IsNot Nothing AndAlso dr.Count > 0 Then
                For Each iRow As DataRow In dr
                    Dim aUser As New Ralvaria.Models.UserData
                    aUser.id = NullToInteger(iRow("id"), -1)
                    aUser.external_id = NullToString(iRow("external_id"), "")
                    aUser.external_data_2 = NullToString(iRow("external_data_2"), "")
                    lstUsers.Add(aUser)
                Next
            End If
        End If
        Dim lstPictures As List(Of Ralvaria.Models.BaseData) = New List(Of Ralvaria.Models.BaseData)
        Dim iPicCtr As Integer = 0

        For Each aUser As Ralvaria.Models.UserData In lstUsers

            If Not String.IsNullOrEmpty(aUser.external_data_2) Then

                Dim pictureArray As Byte() = GetMaxxessAPIObject("EmpPicture/id/" & aUser.external_id)
                If pictureArray IsNot Nothing Then
                    Dim user_picture As New Ralvaria.Models.PictureData
                    user_picture.external_id = aUser.external_id
                    user_picture.picture = pictureArray

                    lstPictures.Add(user_picture)
                    iPicCtr += 1
                End If
                ' iPicCtr counts pictures fetched, so the 1000th, 2000th and so on trigger a
                ' flush; the Count check stops an empty list being raised.
                If iPicCtr > 0 AndAlso iPicCtr Mod 1000 = 0 AndAlso lstPictures.Count > 0 Then
                    MyBase.RaisePicturesUpdated(lstPictures)
                    lstPictures.Clear()
                End If

            End If

        Next
        If lstPictures.Count > 0 Then
            MyBase.RaisePicturesUpdated(lstPictures)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Returns one id/name item per template object with an id key, from the unpaged /Template
    ''' route; a failed or empty fetch gives an empty list.
    ''' </summary>
    Public Function GetListTemplates(ByRef sErr As String) As List(Of Ralvaria.Forms.ItemWithID)
        Dim lstReturn As New List(Of Ralvaria.Forms.ItemWithID)
        Dim jArray As Newtonsoft.Json.Linq.JArray = GetMaxxessAPIData("/Template", False, "", "")
        If jArray IsNot Nothing AndAlso jArray.Count > 0 Then
            For Each jObj As Newtonsoft.Json.Linq.JObject In jArray
                If jObj.ContainsKey("id") Then
                    Dim item As New Ralvaria.Forms.ItemWithID
                    item.ID = GetJobjectKey(jObj, "id", "")
                    item.Name = GetJobjectKey(jObj, "name", "")
                    lstReturn.Add(item)
                End If
            Next
        End If
        Return lstReturn
    End Function

#Region "Badge/Cards"
    ''' <summary>
    ''' Maps one badge object. The remote badgeStatus becomes the local invalid text through the
    ''' cached status table. An allowed status becomes "Expired" once the expire date has passed and
    ''' empty before that; a disallowed one becomes that status's name; an unknown status keeps its
    ''' raw value. An otherwise valid badge is then marked invalid when the owner's allowed UDF is
    ''' not "1", or, with cardholder dates on, when the owner is past end_date or before start_date.
    ''' </summary>
    Private Function MapBadgeData(ByVal jData As Newtonsoft.Json.Linq.JObject, ByVal htLookup As Hashtable, bdifferent As Boolean) As Ralvaria.Models.BadgeData
        Dim badgedata As New Ralvaria.Models.BadgeData
        Dim sSearchForUserID As String = GetJobjectKey(jData, "personId", "")
        badgedata.external_id = GetJobjectKey(jData, "badgeId", "")
        badgedata.external_data = GetJobjectKey(jData, "modifyDate", "")

        badgedata.expiration_date = NullToDate(GetJobjectKey(jData, "expireDate", "")).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF")

        Dim sBadgeNumber As String = GetJobjectKey(jData, "badgeNumber", "")
        badgedata.badge_no = sBadgeNumber
        badgedata.invalid = GetJobjectKey(jData, "badgeStatus", "")
        Dim kvp As New KeyValuePair(Of String, Boolean)
        If m_htBadgeStatuses.ContainsKey(badgedata.invalid) Then
            kvp = m_htBadgeStatuses(badgedata.invalid)
            If kvp.Value Then
                If DateAndTime.Now >= badgedata.expiration_date Then
                    badgedata.invalid = "Expired"
                Else
                    badgedata.invalid = ""  'If expired date is beyond now.
                End If
            Else
                badgedata.invalid = kvp.Key
            End If
        End If
        'Look up userdata and compare with workgroup stuff too
        Dim uData As Ralvaria.Models.UserData = Nothing
        ' htLookup is keyed by the raw remote person id, so personId is used without the prefix.
        If Not String.IsNullOrEmpty(sSearchForUserID) Then
            uData = htLookup(sSearchForUserID)
        End If
        If uData IsNot Nothing Then
            Dim htUDFs As Hashtable = uData.htCustomFields
            badgedata.user_id = uData.id
            'This next part checks the allowed field gives allowed == 1.  If it doesn't it marks the badge invalid "User Not Enabled"
            SyncLock Me.m_oUDFLock
                If String.IsNullOrEmpty(badgedata.invalid) AndAlso htUDFs IsNot Nothing AndAlso htUDFs.Count > 0 Then
                    If htUDFs.Item(Udfs(GetExternalIDPrefix() & "allowed")) <> "1" Then
                        badgedata.invalid = "User Not Enabled"
                    End If
                End If
            End SyncLock
            If m_bCardholderExpirationDates AndAlso String.IsNullOrEmpty(badgedata.invalid) Then
                ' Date.MinValue marks an unset date and is ignored. When both checks hit, the
                ' not-yet-active text wins because it is assigned last.
                If DateAndTime.Now >= uData.end_date AndAlso uData.end_date <> Date.MinValue Then
                    badgedata.invalid = "Cardholder Expired"
                End If
                If DateAndTime.Now < uData.start_date AndAlso uData.start_date <> Date.MinValue Then
                    badgedata.invalid = "Cardholder Not Active Yet"
                End If
            End If
        End If
        badgedata.badge_type_id = GetJobjectKey(jData, "badgeType", "")


        ' A badge whose user_id ends at -1 is dropped from the sync.
        If badgedata.user_id = -1 Then
            Return Nothing
        End If
        Return badgedata
    End Function

    ''' <summary>
    ''' Loads the badge status table once per manager object and keeps it for later runs. If the
    ''' fetch gives Nothing, the cache stays Nothing and the next call tries again. Statuses are
    ''' keyed by their value, and entries with no value are skipped.
    ''' </summary>
    Private Function UpdateBadges(ByRef sErr As String, htUsers As Hashtable, bPartial As Boolean) As Boolean

        ' Get Badge Status - Do it here once because we need to match to the number.
        If m_htBadgeStatuses Is Nothing Then
            Dim jArray As Newtonsoft.Json.Linq.JArray = GetMaxxessAPIData("BadgeStatus", False, "", "")
            If jArray IsNot Nothing Then
                m_htBadgeStatuses = New Hashtable
                For Each jObj As Newtonsoft.Json.Linq.JObject In jArray
                    Dim sValue As String = ""
                    Dim sName As String = ""
                    Dim bEnabled As Boolean = True
                    sValue = GetJobjectKey(jObj, "value", "")
                    sName = GetJobjectKey(jObj, "name", "")
                    bEnabled = GetJobjectKey(jObj, "isAllowed", "")
                    If Not String.IsNullOrEmpty(sValue) Then
                        Dim kvp As New KeyValuePair(Of String, Boolean)(sName, bEnabled)
                        m_htBadgeStatuses(sValue) = kvp
                    End If

                Next
            End If
        End If

        ' A partial run passes no removal callback, so badge removals are raised only on a full
        ' run.
        If bPartial Then
            Return UpdateGenericTable("/EmpBadge?", "", "", True, "badges", htUsers, Nothing, Nothing, AddressOf MapBadgeData, AddressOf MyBase.RaiseBadgesUpdated, Nothing, "")
        Else
            Return UpdateGenericTable("/EmpBadge?", "", "", True, "badges", htUsers, Nothing, Nothing, AddressOf MapBadgeData, AddressOf MyBase.RaiseBadgesUpdated, AddressOf MyBase.RaiseBadgesRemoved, "")
        End If
    End Function
#End Region

#Region "Readers"
    ''' <summary>
    ''' Disabled doors return Nothing and are left out of the fetched list. Enabled ones keep doorId
    ''' as external_id and doorAddress in external_data, which AddActivity later sends, prefix
    ''' removed, as the event address.
    ''' </summary>
    Private Function MapReaderData(ByVal jData As Newtonsoft.Json.Linq.JObject) As Ralvaria.Models.ReaderData
        Dim readerdata As New Ralvaria.Models.ReaderData
        Dim bEnabled As Boolean = GetJobjectKey(jData, "enable", "")
        readerdata.external_id = GetJobjectKey(jData, "doorId", "")
        readerdata.external_data = GetJobjectKey(jData, "doorAddress", "")
        readerdata.name = GetJobjectKey(jData, "doorName", "")
        If Not bEnabled Then
            MyBase.RaiseLoggedEvent("Door is not enabled. Not Mapping " & readerdata.name, Ralvaria.Utilities.Logging.LOG_TYPE.Debug)
            Return Nothing
        End If

        Return readerdata
    End Function

    ''' <summary>
    ''' Fetches the full door list, paged, and raises removals; no lookup table is needed.
    ''' </summary>
    Private Function UpdateReaders(ByRef sErr As String) As Boolean
        ' No rules on readers yet
        Dim sAPIRoute = "/Door?"
        Dim sSortBy = ""
        Dim sFilterBy = ""
        Dim bPagination As Boolean = True
        Dim sTable As String = "readers"
        Dim mapping As New BaseDataDelegateMapData(AddressOf MapReaderData)
        Dim DRUFunction As New DelegateRecordsUpdated(AddressOf MyBase.RaiseReadersUpdated)
        Dim DRDFunction As New DelegateRecordDeleted(AddressOf MyBase.RaiseReadersRemoved)
        Return UpdateGenericTable(sAPIRoute, sSortBy, sFilterBy, bPagination, sTable, Nothing, mapping, Nothing, Nothing, DRUFunction, DRDFunction, "")
    End Function
#End Region

#Region "AccessLevels/Groups"
    ''' <summary>
    ''' Access levels map to groups, with the enabled flag kept as text in external_data.
    ''' </summary>
    Private Function MapGroupData(ByVal jData As Newtonsoft.Json.Linq.JObject) As Ralvaria.Models.GroupData
        Dim groupdata As New Ralvaria.Models.GroupData
        groupdata.external_id = GetJobjectKey(jData, "id", "")
        groupdata.name = GetJobjectKey(jData, "name", "")
        groupdata.external_data = GetJobjectKey(jData, "enabled", "")
        Return groupdata
    End Function

    ''' <summary>
    ''' lstGroups can be passed to receive the fetched groups; callers here pass Nothing.
    ''' </summary>
    Private Function UpdateGroups(ByRef sErr As String, Optional ByRef lstGroups As List(Of Ralvaria.Models.BaseData) = Nothing) As Boolean
        Dim sAPIRoute = "/AccessLevel?"
        Dim sSortBy = ""
        Dim sFilterBy = ""
        Dim bPagination As Boolean = True
        Dim sTable As String = "groups"
        Dim mapping As New BaseDataDelegateMapData(AddressOf MapGroupData)
        Dim DRUFunction As New DelegateRecordsUpdated(AddressOf MyBase.RaiseGroupsUpdated)
        Dim DRDFunction As New DelegateRecordDeleted(AddressOf MyBase.RaiseGroupsRemoved)
        Return UpdateGenericTable(sAPIRoute, sSortBy, sFilterBy, bPagination, sTable, Nothing, mapping, Nothing, Nothing, DRUFunction, DRDFunction, "", Nothing, Nothing, lstGroups)

    End Function
#End Region

#Region "GroupUsers"
    ''' <summary>
    ''' Only assigned entries become links. external_id joins the access level id and the assignment
    ''' id, so level 7 and id 42 give "7:42". user_id is found in htUsers under the prefixed
    ''' cardholderId, and group_id is filled in by the caller.
    ''' </summary>
    Private Function MapGroupUserData(ByVal jData As Newtonsoft.Json.Linq.JObject, htUsers As Hashtable, lst As List(Of Ralvaria.Models.BaseData)) As Ralvaria.Models.GroupUserData
        Dim aGU As New Ralvaria.Models.GroupUserData
        Dim aAssigned = GetJobjectKey(jData, "assigned", "")
        If Not CBool(aAssigned) Then
            Return Nothing
        End If
        aGU.external_id = GetJobjectKey(jData, "accessLevelId", "") & ":" & GetJobjectKey(jData, "id", "")
        Dim sExternalUserID = Me.GetExternalIDPrefix & GetJobjectKey(jData, "cardholderId", "")
        ' A cardholder missing from htUsers gives Nothing, which converts to 0 in the Integer.
        Dim uid As Integer = htUsers(sExternalUserID)
        aGU.user_id = uid

        Return aGU 'Controlled in the generic update.
    End Function

    ''' <summary>
    ''' Fetches the assignment list of each locally known group in turn, tags every link with that
    ''' group's local id and gathers them into lstAll. It stops at the first failed fetch, and
    ''' removals and updates are raised only when every fetch succeeded. With no groups at all,
    ''' nothing is raised and False is returned.
    ''' </summary>
    Private Function UpdateGroupsUsers(ByRef sErr As String, htGroupsMapping As Hashtable, htUsers As Hashtable) As Boolean

        If htGroupsMapping Is Nothing Then htGroupsMapping = GetTableMappingsIntoHashTable("groups", "external_id", False, Nothing, Nothing)
        If htUsers Is Nothing Then htUsers = GetTableMappingsIntoHashTable("users", "external_id", False, Nothing, Nothing)

        Dim bAllAdded As Boolean = False
        Dim lstAll As New List(Of Ralvaria.Models.BaseData)

        For Each aKey As String In htGroupsMapping.Keys
            ' Call with the mapping function but with the filter set to only use edited cardholders (link changes too)
            ' Each Group / cardholder pair is static.  Grants (linkings) process for Group to Cardholder changes as well.
            Dim lstAddedAndDeleted As New List(Of Ralvaria.Models.BaseData)
            ' Map keys carry the local prefix, and the route needs the bare remote access-level
            ' id.
            Dim sGroupKey As String = RemoveDMPrefix(aKey)
            ' Do / update function
            bAllAdded = UpdateGenericTable("/AccessLevelAssign/" & sGroupKey & "/", "", "", True, "groups_users", htUsers, Nothing, AddressOf MapGroupUserData, Nothing, Nothing, Nothing, "", Nothing, Nothing, lstAddedAndDeleted)
            For Each gu As Ralvaria.Models.GroupUserData In lstAddedAndDeleted
                gu.group_id = htGroupsMapping.Item(aKey)
                lstAll.Add(gu)
            Next
            If Not bAllAdded Then
                Exit For
            End If
        Next
        If bAllAdded Then 'Need to do individual update.
            'Bulk sync Delete
            Dim lstDeletedData As List(Of Ralvaria.Models.BaseData) = GetDeletedRecords("groups_users", lstAll, True, Nothing)
            If lstDeletedData IsNot Nothing AndAlso lstDeletedData.Count > 0 Then
                MyBase.RaiseGroupsUsersRemoved(lstDeletedData)
            End If
            If lstAll.Count > 0 Then
                MyBase.RaiseGroupsUsersUpdated(lstAll)
            End If
        End If
        Return bAllAdded

    End Function


#End Region

#Region "GroupReaders"
    ''' <summary>
    ''' Works like MapGroupUserData but for doors: external_id is "accessLevelId:doorId", and
    ''' reader_id comes from the prefixed readers map, 0 when the door is not there.
    ''' </summary>
    Private Function MapGroupReaderData(ByVal jData As Newtonsoft.Json.Linq.JObject, htReaders As Hashtable, lst As List(Of Ralvaria.Models.BaseData)) As Ralvaria.Models.GroupReaderData
        Dim aGR As New Ralvaria.Models.GroupReaderData
        Dim aAssigned = GetJobjectKey(jData, "assigned", "")
        If Not CBool(aAssigned) Then
            Return Nothing
        End If
        aGR.external_id = GetJobjectKey(jData, "accessLevelId", "") & ":" & GetJobjectKey(jData, "doorId", "")

        Dim sExternalReaderID = Me.GetExternalIDPrefix & GetJobjectKey(jData, "doorId", "")
        Dim rid As Integer = htReaders(sExternalReaderID)
        aGR.reader_id = rid
        Return aGR
    End Function

    ''' <summary>
    ''' Mirrors UpdateGroupsUsers for door links, using /AccessLevelItem/{id} and the readers map.
    ''' It also stops at the first failure and raises nothing unless every fetch succeeded.
    ''' </summary>
    Private Function UpdateGroupsReaders(ByRef sErr As String, htGroupsMapping As Hashtable, htReaders As Hashtable) As Boolean
        If htGroupsMapping Is Nothing Then htGroupsMapping = GetTableMappingsIntoHashTable("groups", "external_id", False, Nothing, Nothing)
        If htReaders Is Nothing Then htReaders = GetTableMappingsIntoHashTable("readers", "external_id", False, Nothing, Nothing)

        Dim bAllAdded As Boolean = False
        Dim lstAll As New List(Of Ralvaria.Models.BaseData)
        For Each aKey As String In htGroupsMapping.Keys
            ' Call with the mapping function but with the filter set to only use edited cardholders (link changes too)
            ' Each Cardholder / Group pair is static.  Grants (linkings) process for Group to Cardholder changes as well.
            Dim lstAddedAndDeleted As New List(Of Ralvaria.Models.BaseData)
            Dim sGroupKey As String = RemoveDMPrefix(aKey)
            ' Do / update function
            bAllAdded = UpdateGenericTable("/AccessLevelItem/" & sGroupKey, "", "", True, "groups_readers", htReaders, Nothing, AddressOf MapGroupReaderData, Nothing, Nothing, Nothing, "", Nothing, Nothing, lstAddedAndDeleted)
            For Each gr As Ralvaria.Models.GroupReaderData In lstAddedAndDeleted
                gr.group_id = htGroupsMapping(aKey)
                lstAll.Add(gr)
            Next
            If Not bAllAdded Then
                Exit For
            End If
        Next
        If bAllAdded Then 'Need to do individual update.
            'Bulk sync Delete
            Dim lstDeletedData As List(Of Ralvaria.Models.BaseData) = GetDeletedRecords("groups_readers", lstAll, True, Nothing)
            If lstDeletedData IsNot Nothing AndAlso lstDeletedData.Count > 0 Then
                MyBase.RaiseGroupsReadersRemoved(lstDeletedData)
            End If
            If lstAll.Count > 0 Then
                MyBase.RaiseGroupsReadersUpdated(lstAll)
            End If
        End If
        Return bAllAdded

    End Function


#End Region

    ''' <summary>
    ''' Returns the raw JToken for sKey and leaves conversion to the caller's assignment, such as to
    ''' String or Boolean. A Nothing object, a missing key or a JSON null gives defaultValue. Only
    ''' the missing-key case logs a warning, which includes the whole object.
    ''' </summary>
    Private Function GetJobjectKey(jData As Newtonsoft.Json.Linq.JObject, sKey As String, Optional defaultValue As Object = "") As Object
        If jData Is Nothing Then Return defaultValue
        If Not jData.ContainsKey(sKey) Then
            MyBase.RaiseLoggedEvent("Expected Key '" & sKey & "' in jObject:" & jData.ToString, Ralvaria.Utilities.Logging.LOG_TYPE.Warning)
            Return defaultValue
        End If
        If jData(sKey).Type = Newtonsoft.Json.Linq.JTokenType.Null Then Return defaultValue

        Return jData.GetValue(sKey)
    End Function

End Class
