' Keeps the local database in step with a GMS access-control system. Cardholders, pictures,
' badges, badge types, groups, readers, time zones and their links are read from GMS-side tables
' through SqlDataAccess and the GMS API, mapped into BaseData records, checked against local
' tables through g_dbConn, and published through the base class's Raise methods. In the other
' direction, local badge activities are sent to GMS as card-read alarm messages, and GMS log
' transactions are pulled back as activities. Serialized card-holder and card-access events arrive
' either as message-queue text or as lines of an event file watched by a FileSystemWatcher, and
' both paths share ProcessEvents. TestConnect must succeed before picture lookups and activity
' sending, because it creates the shared API client context and the watcher. Sync cursors (last
' partial sync, last user modification time and last activity sequence number) are written back
' into m_htSettings and announced, so the next run resumes from them.
Imports System.IO
Imports DataManagerBase
Imports SolleFen
Imports System.Threading
Imports APIs_AppServices
Imports Pacom.GMS_API
Imports Pacom.Gms.EventReceiving
Imports Pacom.GMS_API.APIClient
Imports APIs_AppServices.GMSPublic
Imports Pacom.GMS_API.Database
Imports Pacom.GMS_API.AccessControl
Imports System.Runtime.Serialization.Formatters.Binary
Imports Pacom.GMS_API.Files
Imports Ralvaria.Utilities
Imports Ralvaria.Models

''' <summary>
''' Results leave this class through the inherited Raise methods and the inherited settings
''' hashtable m_htSettings. The class itself only queries, maps and decides which records count as
''' updated, removed or added.
''' </summary>
Public Class PacomGMSDataManager
    Inherits DataManagerBase.cBaseDataManager

    ''' <summary>
    ''' Parsed with Byte.Parse in TestConnect, so it must be a whole number from 0 to 255. Any other
    ''' value makes TestConnect fail before the login is attempted.
    ''' </summary>
    Private m_sWsid As String = ""
    ''' <summary>
    ''' These credentials, together with m_sPassword, build a new GMSOperator on every TestConnect
    ''' call.
    ''' </summary>
    Private m_sUserName As String = ""
    Private m_sPassword As String = ""
    ''' <summary>
    ''' When True, StartWatchingTables and StopWatchingTables skip attaching and detaching the
    ''' event-file Changed handler.
    ''' </summary>
    Private m_bEnableLog As Boolean = False
    Private m_sWritelogPath As String = ""
    ''' <summary>
    ''' Default folder for the event file under CommonApplicationData. The Replace collapses any
    ''' doubled backslash produced when the special-folder path is joined to the relative part.
    ''' </summary>
    Private m_sEventFileLocation As String = (Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\Ralvaria\XPressEntry\Pacom\").Replace("\\", "\")
    ''' <summary>
    ''' When non-empty, AddWatcherForEventFile uses this path instead of pathDefaultString as the
    ''' file OnChanged reads.
    ''' </summary>
    Private m_sEventLocationFile As String = ""
    ''' <summary>
    ''' When either this flag or m_bWatchingTables is True, GetStatus reports success without
    ''' calling TestConnect.
    ''' </summary>
    Private m_bvsSyncTablesConnected As Boolean = False
    Private m_bWatchingTables As Boolean = False
    Private m_sEntryReaderGMS As String = ""
    Private m_sExitReaderGMS As String = ""
    ''' <summary>
    ''' Set to the current time only after every step of UpdatePartialTables succeeds. It is stored
    ''' as last_partial_sync.
    ''' </summary>
    Private m_dtLastPartialUpdate As DateTime
    ''' <summary>
    ''' High-water mark of carddetail modification time. Partial user sync fetches only rows
    ''' modified after it, and MinValue makes the partial query return every row.
    ''' </summary>
    Private m_dtLastUserUpdatedTime As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Highest LOGDATA SeqNo already imported. GetActivitiesFromDM reads only rows above it and
    ''' advances it after a successful pull.
    ''' </summary>
    Private m_iLastActivityID As Integer = 0
    Private m_eventFileReader As StreamReader = Nothing
    ''' <summary>
    ''' Created once, on the first successful login in TestConnect, and then reused. MapPicture and
    ''' SendXPressEntryActivitiesToDM rely on it, so both must run after a successful TestConnect.
    ''' </summary>
    Private m_clientContext As APIClientContext = Nothing

    Overrides Function GetDataManagerType() As DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE
        Return modDataManagerEnums.DATAMANAGER_TYPE.PACOMGMS
    End Function
    ''' <summary>
    ''' One row per carddetail record. formattedCardNumber becomes the user's external id, and
    ''' DateModified, built from ModDate and ModTime, drives the partial-sync cursor.
    ''' GetUsersAndPictures appends its own WHERE, ORDER BY and paging clauses, so this text must
    ''' end at the FROM table.
    ''' </summary>
    Private Const sSQLUsersPACOM As String = "SELECT dbo.fn_FormatCardnumber(CardNumber) As formattedCardNumber, CardNumber, LastName, FirstName, MidleName,PersonalID,Street,City,State,Zip,HomePhone,OfficePhone,dbo.fn_GetGmsDateTime(ModDate,ModTime) AS DateModified FROM carddetail"
    ''' <summary>
    ''' One row per card, joined with its code, status name and card type, so the same row feeds
    ''' both MapBadgeTypeData and MapBadgeData. The card table is aliased ci, and
    ''' GetBadgesAndUserGroups may append a WHERE clause on ci.CardNumber, so the text must end
    ''' after the last JOIN.
    ''' </summary>
    Private Const sSQLBadgesPACOM As String = "SELECT dbo.fn_FormatCardnumber(ci.CardNumber) as 'formattedCardNumber'
  ,ci.CardNumber,ci.CardType,dbo.fn_GetGmsDateTime(ci.ValidDateFrom,0) as 'ValidDateFrom'
  ,dbo.fn_GetGmsDateTime(ci.ValidDateTo,0) as 'ValidDateTo',cst.Name as 'CardStatus'
  ,cd.CardCode,cd.IssueNo,cd.Facility,cd.PrintedNo,ct.Name as 'CardTypeName',ct.Id as 'CardTypeId' FROM CARDINFO ci
	JOIN cardcode cd on ci.CardNumber=cd.CardNumber
	JOIN cardstatustypes cst on ci.Status=cst.Id
	JOIN CARDTYPES ct on ci.CardType=ct.Id"
    ''' <summary>
    ''' Built from m_sEventFileLocation. Field initializers run in declaration order, so this
    ''' declaration must stay below that field's.
    ''' </summary>
    Private ReadOnly pathDefaultString As String = m_sEventFileLocation + "EventText.txt"
    ''' <summary>
    ''' The file that OnChanged reads. AddWatcherForEventFile reassigns it each time TestConnect
    ''' runs.
    ''' </summary>
    Private pathString As String = pathDefaultString

    Private Const sSQLGroupsUsersPACOM As String = "SELECT dbo.fn_FormatCardnumber(CardNumber) as 'formattedCardNumber',cardNumber,GLOBALACCESSGROUP.GAGNo,FAGNo,GLOBALACCESSGROUP.Name as Name FROM CARDACCESSINFO 
  JOIN GLOBALACCESSGROUP ON CARDACCESSINFO.GAGNo= GLOBALACCESSGROUP.GagNo"

    ''' <summary>
    ''' Maps each non-deleted local door to its entry and exit reader, with both zone ids and zone
    ''' names. Readers that are deleted or lack an external id come back as nulls through the left
    ''' joins. MapActivityData filters this table by reader external id to fill door and zone
    ''' fields.
    ''' </summary>
    Private Const sSQLReadersXPE As String = "select r_exit.external_id as exitReader, r_exit.id as exitReaderId,r_exit.name as exitReaderName,
      r_entry.external_id as entryReader,r_entry.id as entryReaderId,r_entry.name as entryReaderName,
      d.id as doorId,d.zone_1_id,d.zone_2_id,(select name from zones where id = d.zone_1_id) as zone_1_name,
     (select name from zones where id = d.zone_2_id) as zone_2_name from doors d
     left join readers r_entry on r_entry.id= d.external_entry_reader_id and r_entry.external_id is not null and r_entry.deleted_at is null
     left join readers r_exit on d.external_exit_reader_id = r_exit.id and r_exit.external_id is not null and r_exit.deleted_at is null where d.deleted_at is null"

    ''' <summary>
    ''' Returns the live hashtable, so cursor values written into m_htSettings by the sync methods
    ''' are visible to whoever holds it.
    ''' </summary>
    Overrides Function GetSettings() As System.Collections.Hashtable
        Return m_htSettings
    End Function

    ''' <summary>
    ''' The base call runs first and fills m_htSettings, which the rest of this method reads. Every
    ''' key is optional, and a missing key keeps the field's current value. A value that CStr,
    ''' CBool, CDate or CInt cannot convert throws out of this method.
    ''' </summary>
    Overrides Sub SetSettings(ByVal ht As System.Collections.Hashtable, ByVal dbConn As Ralvaria.Utilities.cDb)

        MyBase.SetSettings(ht, dbConn)

        If m_htSettings.Contains("WorkstationId") Then
            m_sWsid = CStr(m_htSettings.Item("WorkstationId"))
        End If

        If m_htSettings.Contains("UserName") Then
            m_sUserName = CStr(m_htSettings("UserName"))
        End If

        If m_htSettings.Contains("Password") Then
            m_sPassword = CStr(m_htSettings("Password"))
        End If

        If m_htSettings.Contains("EventLocationFile") Then
            m_sEventLocationFile = CStr(m_htSettings("EventLocationFile"))
        End If

        If m_htSettings.Contains("EntryReaderGMS") Then
            m_sEntryReaderGMS = CStr(m_htSettings("EntryReaderGMS"))
        End If

        If m_htSettings.Contains("ExitReaderGMS") Then
            m_sExitReaderGMS = CStr(m_htSettings("ExitReaderGMS"))
        End If

        If m_htSettings.Contains("EnableLogging") Then
            m_bEnableLog = CBool(m_htSettings("EnableLogging"))
        End If

        If m_htSettings.Contains("WriteLogPath") Then
            m_sWritelogPath = CStr(m_htSettings("WriteLogPath"))
        End If

        ' This cursor is read from the incoming ht, while the other keys are read from
        ' m_htSettings after the base call has loaded it.
        If ht.ContainsKey("last_partial_sync") Then
            m_dtLastPartialUpdate = CDate(ht.Item("last_partial_sync"))
        End If

        If m_htSettings.ContainsKey("last_activity") Then
            m_iLastActivityID = CInt(m_htSettings("last_activity"))
        End If

        If m_htSettings.ContainsKey("last_user_updated") Then
            m_dtLastUserUpdatedTime = CDate(m_htSettings("last_user_updated"))
        End If
    End Sub

    ''' <summary>
    ''' Callers such as StartWatchingTables and the update methods call this mostly for
    ''' TestConnect's side effects, which are the client context and the file watcher. They discard
    ''' the Boolean result.
    ''' </summary>
    Overrides Function GetStatus(ByRef sErr As String) As Boolean
        Dim bRet As Boolean = False
        If Me.m_bWatchingTables Or Me.m_bvsSyncTablesConnected Then
            bRet = True
        Else
            bRet = Me.TestConnect(sErr)
        End If
        Return bRet
    End Function

    'Override this function in a functioning plug-in Data Manager to show a form that 
    'fills in the settings hashtable.  Returns dialogresult.
    Overrides Function ShowSettingsForm() As System.Windows.Forms.DialogResult
        Dim dlg As New frmPacomGMSDataManager

        Return dlg.ShowPacomGMSSetup(m_htSettings, g_dbConn, m_DMGuid)
    End Function
    ''' <summary>
    ''' This function will start watching the tables in GMS Database.
    ''' </summary>
    ''' <remarks></remarks>
    Overrides Sub StartWatchingTables()
        ' Runs TestConnect first so that fsw exists before the thread below checks it. If
        ' TestConnect throws before reaching AddWatcherForEventFile, fsw stays Nothing and the
        ' thread does nothing.
        Call GetStatus("")
        MyBase.StartWatchingTables()
        ' When the base message-queue mode is on, events arrive through
        ' ProcessMessageQueueSoftwareEventList instead, so no file watching is set up.
        If Not m_bEnableMSMQ Then
            ' The watcher is configured on a separate thread because WaitForChanged blocks the
            ' calling thread until a change occurs in the watched directory.
            Dim stThread As New System.Threading.Thread(
                Sub()
                    If fsw IsNot Nothing Then
                        If Not m_bEnableLog Then
                            AddHandler fsw.Changed, AddressOf OnChanged
                            With fsw
                                .EnableRaisingEvents = True
                                .IncludeSubdirectories = True
                                ' The assignments to Filter and NotifyFilter after this call run
                                ' only once WaitForChanged returns. Until then, the watcher uses
                                ' the settings it already had.
                                .WaitForChanged(IO.WatcherChangeTypes.Changed)
                                .Filter = "*.txt"
                                .NotifyFilter = IO.NotifyFilters.LastWrite
                            End With
                        End If
                    End If
                End Sub)
            stThread.Start()
        End If

    End Sub

    ''' <summary>
    ''' This function will stop watching the tables.
    ''' </summary>
    ''' <remarks></remarks>
    Overrides Sub StopWatchingTables()
        ' Detaches OnChanged under the same m_bEnableLog condition used to attach it. The watcher
        ' object itself is kept for the next start.
        MyBase.StopWatchingTables()
        If Not m_bEnableLog Then
            If fsw IsNot Nothing Then
                RemoveHandler fsw.Changed, AddressOf OnChanged
            End If
        End If
    End Sub
    ''' <summary>
    ''' Runs the sync steps in a fixed order and stops at the first step that returns False. Later
    ''' steps resolve local ids from the local groups, readers and timezones tables, so groups,
    ''' readers and time zones come first.
    ''' </summary>
    Overrides Function UpdatePartialTables(ByVal sender As Object) As Boolean
        Dim bRet As Boolean = True
        Call GetStatus("")
        RaiseLoggedEvent("Partial Table Update Begin: " & DateAndTime.Now.ToLongTimeString, Ralvaria.Utilities.Logging.LOG_TYPE.WARNING)
        ' Filled by GetUsersAndPictures through ByRef with the cardholders changed since the
        ' cursor. GetBadgesAndUserGroups then limits badge and group-user queries to those cards.
        Dim lstUsers As New List(Of BaseData)

        If bRet Then
            bRet = GetGroups()
        End If

        If bRet Then
            bRet = GetReaders()
        End If

        If bRet Then
            bRet = GetTimeZones()
        End If

        If bRet Then
            bRet = GetTimeZoneIntervals()
        End If

        If bRet Then
            bRet = GetGroupReaders()
        End If


        If bRet Then
            ' In partial mode, only carddetail rows modified after m_dtLastUserUpdatedTime are
            ' fetched, and deletion detection is skipped.
            bRet = GetUsersAndPictures(True, lstUsers)
        End If

        If bRet Then
            bRet = GetBadgesAndUserGroups(True, lstUsers)
        End If

        ' The partial-sync cursor moves only when the whole chain succeeded, so a failed run is
        ' retried from the same point.
        If bRet Then
            m_dtLastPartialUpdate = Now()
            m_htSettings.Item("last_partial_sync") = m_dtLastPartialUpdate
            RaiseTableStateChangedFromDataManager("last_partial_sync", m_dtLastPartialUpdate)
        End If
        RaiseLoggedEvent("Partial Table Update Finish: " & DateAndTime.Now.ToLongTimeString, Ralvaria.Utilities.Logging.LOG_TYPE.WARNING)

        Return bRet
    End Function
    ''' <summary>
    ''' Same step order as UpdatePartialTables, but in full mode. Users, pictures, badges, badge
    ''' types and group-users also get deletion detection. The last_partial_sync cursor is left
    ''' untouched.
    ''' </summary>
    Overrides Function UpdateTables(ByVal sender As Object) As Boolean
        Dim bRet As Boolean = True
        Call GetStatus("")
        RaiseLoggedEvent("Full Table Update Begin: " & DateAndTime.Now.ToLongTimeString, Ralvaria.Utilities.Logging.LOG_TYPE.WARNING)

        If bRet Then
            bRet = GetGroups()
        End If

        If bRet Then
            bRet = GetReaders()
        End If

        If bRet Then
            bRet = GetTimeZones()
        End If

        If bRet Then
            bRet = GetTimeZoneIntervals()
        End If

        If bRet Then
            bRet = GetGroupReaders()
        End If


        If bRet Then
            bRet = GetUsersAndPictures()
        End If

        If bRet Then
            bRet = GetBadgesAndUserGroups()
        End If
        RaiseLoggedEvent("Full Table Update Finish: " & DateAndTime.Now.ToLongTimeString, Ralvaria.Utilities.Logging.LOG_TYPE.WARNING)
        Return bRet
    End Function
    ''' <summary>
    ''' Pushes local activities first and then pulls GMS activities. The return value reflects only
    ''' the pull; the push's own result is not kept.
    ''' </summary>
    Overrides Function UpdateActivities(ByVal sender As Object) As Boolean
        Dim bRet As Boolean = True
        RaiseLoggedEvent("Activity Update Begin: " & DateAndTime.Now.ToLongTimeString, Ralvaria.Utilities.Logging.LOG_TYPE.WARNING)
        If m_bActivitiesToDM Then
            SendXPressEntryActivitiesToDM(sender)
        End If

        If m_bActivitiesFromDM Then
            ' The pull itself is keyed on m_iLastActivityID inside GetActivitiesFromDM.
            bRet = GetActivitiesFromDM(m_sLastDMActivity)
        End If
        RaiseLoggedEvent("Update Activities Finish: " & DateAndTime.Now.ToLongTimeString, Ralvaria.Utilities.Logging.LOG_TYPE.WARNING)
        Return bRet
    End Function
    ''' <summary>
    ''' Makes sure a client context exists and then hands it to the base implementation as the
    ''' sender. If a context already exists, no new login is attempted.
    ''' </summary>
    Overrides Function SendXPressEntryActivitiesToDM(ByVal sender As Object) As Boolean
        If Not m_bActivitiesToDM Then
            Return False
        End If
        RaiseLoggedEvent("Entering SendXPressEntryActivitiesToDM", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
        Dim bLogin As Boolean = False
        Dim sErr As String = ""
        If m_clientContext Is Nothing Then
            bLogin = TestConnect(sErr)
        Else
            bLogin = True
        End If
        If Not bLogin Then
            RaiseLoggedEvent("Failed to Add Activity.  Login Failed: " & sErr, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
            Return False
        End If
        Return MyBase.SendXPressEntryActivitiesToDM(m_clientContext)
    End Function
    ''' <summary>
    ''' This function will add Accesses/Activities to GMS Server.
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <param name="s"></param>
    ''' <param name="sErr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Overrides Function AddActivity(obj As Ralvaria.Models.ActivityData, s As Object, ByRef sErr As String,
                                   Optional conn As System.Data.Common.DbConnection = Nothing,
                                   Optional trans As System.Data.Common.DbTransaction = Nothing) As Ralvaria.Models.modXPEModelDataTypes.ACTIVITY_RESULT
        ' Turns one local activity into a GMS card-read alarm message and sends it to a GMS event
        ' server on the local machine. Early returns report database problems as ERROR_DB_ERROR
        ' and bad door or reader data as INVALID_PARAMETER. Exceptions while building the message
        ' give ERROR_OTHER, and a failed send gives ERROR_EXCEPTION.
        RaiseLoggedEvent("Sending Activity", Ralvaria.Utilities.Logging.LOG_TYPE.WARNING)
        Dim iRetCode As Ralvaria.Models.modXPEModelDataTypes.ACTIVITY_RESULT = Ralvaria.Models.modXPEModelDataTypes.ACTIVITY_RESULT.SUCCESS
        Dim sReaderID As String = CStr(obj.reader_id)
        Dim iSiteNo As Integer = 0
        Dim iAreaNo As Integer = 0
        Dim iCardStatus As Integer = 0
        Dim sInvalidDesc As String = ""

        Dim gmsevent As New GmsEventSender
        ' The activity time is converted to local time before being written into the message.
        Dim tt As DateTime = obj.timestamp.ToLocalTime
        Try

            gmsevent.AddServerLocation("localhost")

            ' For notes such as "Badge Expired", the second word becomes sInvalidDesc ("Expired").
            ' If notes contains "Badge" but has no space, Split yields one element, the index
            ' throws, and the outer Catch returns ERROR_OTHER.
            If obj.notes.Contains("Badge") Then
                sInvalidDesc = obj.notes.Split(" "c)(1)
            End If

            ' Chooses the transaction status. Granted entry maps to valid. A missing user (user_id
            ' below 1) maps to not programmed. The exact note "NOT AT THIS TIME" maps to invalid
            ' time zone, and Blocked and Expired map to their own codes. Any other non-empty badge
            ' word maps to usage expired. A denial with none of these leaves iCardStatus at 0, the
            ' same value as eValidCard.
            If obj.entry_granted Then
                iCardStatus = eCardTxStatus.eValidCard
            Else
                If obj.user_id < 1 Then
                    iCardStatus = eCardTxStatus.eCardNotProgrammed
                ElseIf obj.notes.Equals("NOT AT THIS TIME") Then
                    iCardStatus = eCardTxStatus.eInvalidTimeZone
                ElseIf sInvalidDesc.Equals("Blocked") Then
                    iCardStatus = eCardTxStatus.eCardBlocked
                ElseIf sInvalidDesc.Equals("Expired") Then
                    iCardStatus = eCardTxStatus.eExpiredCard
                ElseIf Not sInvalidDesc.Equals("") Then
                    iCardStatus = eCardTxStatus.eCardUsageExpired
                End If
            End If

            ' The door row gives the local reader ids on both sides. The activity's destination
            ' zone decides which reader is reported.
            Dim sql As String = "SELECT * from doors where id=" & CStr(obj.door_id)
            RaiseLoggedEvent("DB Query: " + sql, Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)

            ' The error text from this lookup lands in sErr. The second lookup below passes an
            ' empty string instead.
            Dim dr As DataRowCollection = g_dbConn.GetDataRowsBySQL(sql, conn, trans, sErr)

            If dr Is Nothing Then
                Return modXPEModelDataTypes.ACTIVITY_RESULT.ERROR_DB_ERROR
            End If

            If dr.Count <> 1 Then
                sErr = "Activity invalid doors data."
                Return modXPEModelDataTypes.ACTIVITY_RESULT.INVALID_PARAMETER
            End If

            ' If the door's zone_2 is the zone the activity ends in, the entry reader is used;
            ' otherwise the exit reader is used. For example, zone_2_id 7 with zone_end_id 7 picks
            ' external_entry_reader_id. A null zone_2_id becomes -1, which no valid zone id
            ' matches, so the exit reader is picked.
            If NullToInteger(dr.Item(0).Item("zone_2_id"), -1) = obj.zone_end_id Then
                sReaderID = NullToString(dr.Item(0).Item("external_entry_reader_id"), "")
            Else
                sReaderID = NullToString(dr.Item(0).Item("external_exit_reader_id"), "")
            End If
            If sReaderID = "" Then
                sErr = "Activity invalid door missing reader."
                Return modXPEModelDataTypes.ACTIVITY_RESULT.INVALID_PARAMETER
            End If
            sql = "SELECT * from readers where id = " & sReaderID
            dr = g_dbConn.GetDataRowsBySQL(sql, conn, trans, "")
            If dr Is Nothing Then
                Return modXPEModelDataTypes.ACTIVITY_RESULT.ERROR_DB_ERROR
            End If

            If dr.Count <> 1 Then
                sErr = "Activity invalid readers data."
                Return modXPEModelDataTypes.ACTIVITY_RESULT.INVALID_PARAMETER
            End If

            ' After the prefix is removed, the reader's external id is split on underscores. The
            ' first part goes to iAreaNo and the second to iSiteNo, so "3_12" gives area 3 and
            ' site 12. With no underscore, both stay 0.
            Dim arrReaderId As String() = RemoveDMPrefix(NullToString(dr.Item(0).Item("external_id"), "")).Split("_"c)
            If arrReaderId.Length > 1 Then
                iAreaNo = CInt(arrReaderId(0))
                iSiteNo = CInt(arrReaderId(1))
            End If

            ' Each value is parsed through its string form. An area above 65535, a site above 255
            ' or a non-numeric badge_no throws, and the outer Catch then returns ERROR_OTHER.
            Dim areaNo As UInt16 = UInt16.Parse(CStr(iAreaNo))
            Dim siteNo As Byte = Byte.Parse(CStr(iSiteNo))
            Dim cardNo As UInt64 = UInt64.Parse(obj.badge_no)
            Dim issueNo As Byte = Byte.Parse(CStr(0))
            Dim MsgNo As UInt16 = UInt16.Parse(CStr(1))
            Dim accessType As Byte = 0
            accessType = Byte.Parse(CStr(iCardStatus))


            Dim gmsEvent1 As New Pacom.Gms.EventReceiving.GMS_ALMDATAMSG()
            gmsEvent1.m_BC = &H18  'PB_CHANGE_MSGID
            gmsEvent1.m_FC = &H5 'PB_CARDINFO_FC
            ' Splits the area number into two parts by blocks of 50, counting from area 1. Area 51
            ' gives m_A1 = 1 and m_A2 = 0, and area 3 gives m_A1 = 0 and m_A2 = 2.
            gmsEvent1.m_A1 = (areaNo - 1) \ 50
            gmsEvent1.m_A2 = (areaNo - 1) Mod 50
            gmsEvent1.m_D1 = accessType
            ' The card number is spread over single bytes. Bits 0-7 go to m_D3, bits 8-15 to m_D2,
            ' and bits 16-39 to m_D12_17 slots 1 to 3. For card 70000 (hex 11170), m_D3 = 0x70,
            ' m_D2 = 0x11, slot 1 = 0x01, and slots 2 and 3 are 0.
            gmsEvent1.m_D2 = CByte((cardNo >> 8) And &HFFUL)
            gmsEvent1.m_D3 = CByte(cardNo And &HFFUL)
            gmsEvent1.m_D7 = 8 'Number of Bits
            gmsEvent1.m_D8 = &H1  'EvfsLogHelper::kBadgeRead;
            gmsEvent1.m_D9 = siteNo - 1
            gmsEvent1.m_D10 = issueNo
            gmsEvent1.m_D11 = MsgNo
            ' High byte of the 16-bit MsgNo. With MsgNo fixed at 1, this is always 0.
            gmsEvent1.m_D12_17(0) = MsgNo >> 8
            gmsEvent1.m_D12_17(1) = CByte((cardNo >> 16) And &HFFUL)
            gmsEvent1.m_D12_17(2) = CByte((cardNo >> 24) And &HFFUL)
            gmsEvent1.m_D12_17(3) = CByte((cardNo >> 32) And &HFFUL)

            ' Only day, hour, minute and second of the local time are passed. Month and year are
            ' not set here.
            gmsEvent1.SetTime(tt.Day, tt.Hour, tt.Minute, tt.Second)
            gmsEvent1.m_hh = gmsEvent1.m_hh Or &H80
            Dim gmsevent_1 As New GMS_LOGALM(gmsEvent1)

            ' Send failures are caught separately, so they are reported as ERROR_EXCEPTION rather
            ' than the ERROR_OTHER used for failures while building the message.
            Try
                gmsevent.SendGmsEvent(gmsevent_1)
                iRetCode = modXPEModelDataTypes.ACTIVITY_RESULT.SUCCESS
            Catch ex As Exception
                sErr = "Failed to send GMS event: " & GetExceptionText(ex, 25)
                iRetCode = modXPEModelDataTypes.ACTIVITY_RESULT.ERROR_EXCEPTION
            End Try

        Catch ex As Exception
            sErr = "Error occured in send activity: " & GetExceptionText(ex, 25)
            iRetCode = Ralvaria.Models.modXPEModelDataTypes.ACTIVITY_RESULT.ERROR_OTHER
            RaiseLoggedEvent("Send Activity Failed", Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        End Try
        ' Logged after both success and caught exceptions. It is not reached after the early
        ' returns above.
        RaiseLoggedEvent("Integrated Event Send Activity", Ralvaria.Utilities.Logging.LOG_TYPE.WARNING)
        Return iRetCode
    End Function

    ''' <summary>
    ''' obj is the base64 text of one serialized event. Results are appended to lst by
    ''' ProcessEvents.
    ''' </summary>
    Public Overrides Function ProcessMessageQueueSoftwareEventList(obj As Object, ByRef lst As List(Of BaseData), conn As Common.DbConnection, trans As Common.DbTransaction, ByRef sErr As String) As Boolean
        Return ProcessEvents(obj, lst, conn, trans, sErr)
    End Function

    ''' <summary>
    ''' Pages through carddetail 1000 rows at a time. Each page is raised as user and picture
    ''' updates, and the modification cursor advances as it goes. The page count comes from the
    ''' COUNT of the whole table, even in partial mode. With 2500 rows, the loop runs at offsets 0,
    ''' 1000 and 2000. Any page that returns no rows sets bRet to False, but the loop still runs
    ''' through the remaining count.
    ''' </summary>
    Private Function GetUsersAndPictures(Optional bPartial As Boolean = False, Optional ByRef lstAllUsers As List(Of BaseData) = Nothing) As Boolean
        Dim bRet As Boolean = True
        Dim lstAllDeletedUsers As New List(Of BaseData)
        Dim lstAllDeletedPictures As New List(Of BaseData)
        Dim dtLastUpdated As DateTime = DateTime.MinValue
        Dim iRecordCount As Integer = 0
        Dim iFetch As Integer = 1000
        Dim iOffset As Integer = 0
        Dim lstAllPictures As New List(Of BaseData)

        ' Callers may omit the list. A local one is then created, so the accumulation below always
        ' has a target.
        If lstAllUsers Is Nothing Then
            lstAllUsers = New List(Of BaseData)
        End If

        Try
            Dim query As String = "Select COUNT(*) from carddetail"
            iRecordCount = CInt(SqlDataAccess.ExecuteScalar(CommandType.Text, query))

            While iRecordCount > 0
                Dim lstUser As New List(Of BaseData)
                Dim lstPic As New List(Of BaseData)
                Dim strQuery = sSQLUsersPACOM

                If bPartial Then
                    strQuery = strQuery & " WHERE "
                    ' The cursor is embedded as text with milliseconds. FFF drops trailing zeros,
                    ' so .500 is written as .5.
                    Dim sLastModDate As String = Format(m_dtLastUserUpdatedTime, "yyyy-MM-dd HH:mm:ss.FFF")
                    strQuery = strQuery & " dbo.fn_GetGmsDateTime(ModDate,ModTime) > '" & sLastModDate & "' "
                End If
                ' OFFSET/FETCH needs an ORDER BY. Ordering by CardNumber keeps page boundaries
                ' stable between the separate page queries.
                Dim sQueryAddOn As String = " ORDER BY CardNumber OFFSET " & iOffset & " ROWS FETCH NEXT " & iFetch & " ROWS ONLY"

                strQuery = strQuery + sQueryAddOn
                Dim dstb As DataSet = SqlDataAccess.ExecuteDataset(CommandType.Text, strQuery)
                If dstb Is Nothing OrElse dstb.Tables(0).Rows.Count < 1 Then
                    bRet = False
                Else
                    For Each drRow As DataRow In dstb.Tables(0).Rows
                        Dim userdata As BaseData = MapUserData(drRow)
                        If Not userdata Is Nothing Then
                            lstUser.Add(userdata)
                            ' Tracks the newest DateModified among the mapped rows. Pictures do
                            ' not affect the cursor.
                            If dtLastUpdated < NullToDate(drRow("DateModified")) Then
                                dtLastUpdated = NullToDate(drRow("DateModified"))
                            End If
                        End If

                        ' Makes one GMS API call per row. It throws if m_clientContext is still
                        ' Nothing, ending the loop through the Catch.
                        Dim picdata As PictureData = MapPicture(drRow)
                        If picdata IsNot Nothing Then
                            lstPic.Add(CType(picdata, BaseData))
                        End If
                    Next
                End If
                If lstUser.Count > 0 Then
                    RaiseUsersUpdated(lstUser, Nothing)
                End If
                If lstPic.Count > 0 Then
                    RaisePicturesUpdated(lstPic)
                End If
                ' The cursor is saved after each page, so progress from pages already raised is
                ' kept even if a later page throws.
                If m_dtLastUserUpdatedTime < dtLastUpdated Then
                    m_dtLastUserUpdatedTime = dtLastUpdated
                    m_htSettings.Item("last_user_updated") = m_dtLastUserUpdatedTime
                    RaiseTableStateChangedFromDataManager("last_user_updated", m_dtLastUserUpdatedTime)
                End If
                iOffset = iOffset + iFetch
                iRecordCount = iRecordCount - iFetch

                ' The accumulated lists are returned to the caller through ByRef and also used for
                ' deletion detection below.
                lstAllUsers.AddRange(lstUser)
                lstAllPictures.AddRange(lstPic)

                lstUser.Clear()
                lstPic.Clear()
            End While
            ' Deletion detection runs only in full mode, and only when no page failed.
            ' GetDeletedRecords therefore receives the complete set of cardholders and pictures
            ' rather than a filtered or incomplete one.
            If bPartial = False Then
                If bRet Then
                    lstAllDeletedUsers = GetDeletedRecords("users", lstAllUsers, True, Nothing)
                    lstAllDeletedPictures = GetDeletedRecords("pictures", lstAllPictures, True, Nothing)
                    If lstAllDeletedUsers.Count > 0 Then
                        RaiseUsersRemoved(lstAllDeletedUsers)
                    End If
                    If lstAllDeletedPictures.Count > 0 Then
                        RaisePicturesRemoved(lstAllDeletedPictures)
                    End If
                End If
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Error Getting users: " & ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Reads every global access group. GAGNo becomes the external id that group-readers and
    ''' group-users later resolve against.
    ''' </summary>
    Private Function GetGroups() As Boolean
        Dim bRet As Boolean = True
        Dim lstGroups As New List(Of BaseData)
        Dim lstAllDeletedGroups As New List(Of BaseData)
        Try
            Dim strQuery As String = "SELECT GAGNo,Name FROM dbo.GLOBALACCESSGROUP"
            Dim dstb As DataSet
            ' Query failures are caught here, so the outer flow continues. Removal detection is
            ' then skipped, while any groups already mapped are still raised as updates.
            Try
                dstb = SqlDataAccess.ExecuteDataset(CommandType.Text, strQuery)
                If dstb IsNot Nothing Then
                    If dstb.Tables(0) IsNot Nothing Then
                        For Each drRow As DataRow In dstb.Tables(0).Rows
                            Dim groupData As BaseData = MapGroupData(drRow)
                            If Not groupData Is Nothing Then
                                lstGroups.Add(groupData)
                            End If
                        Next
                    Else
                        bRet = False
                    End If
                Else
                    bRet = False
                End If
            Catch ex As Exception
                bRet = False
                RaiseLoggedEvent("Error Getting groups: " & ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
            End Try

            ' Removals are computed only when the whole read succeeded, so a failed query never
            ' causes existing groups to be reported removed.
            If bRet Then
                lstAllDeletedGroups = GetDeletedRecords("groups", lstGroups, True, Nothing)
                If lstAllDeletedGroups.Count > 0 Then
                    RaiseGroupsRemoved(lstAllDeletedGroups)
                End If
            End If

            If lstGroups.Count > 0 Then
                RaiseGroupsUpdated(lstGroups)
                lstGroups.Clear()
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Get  Groups: " & ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.WARNING)
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Time zones come from the GMS API (CardAccess.TimeZones) rather than from SQL. Each
    ''' Passport's ID and Name feed MapTimezoneData.
    ''' </summary>
    Private Function GetTimeZones() As Boolean
        Dim bRet As Boolean = True
        Dim objTimezones As New List(Of BaseData)
        Dim allObjTimezones As New List(Of BaseData)
        Try
            Dim listTimeZones As ArrayList

            Try
                listTimeZones = CardAccess.TimeZones.GetListOfAllTimeZones()
                For Each pass As Passport In listTimeZones
                    Dim objTimezone As TimezoneData = CType(MapTimezoneData(pass), TimezoneData)
                    If Not objTimezone Is Nothing Then
                        objTimezones.Add(objTimezone)
                    End If
                Next
            Catch ex As Exception
                bRet = False
                RaiseLoggedEvent("Error Getting Timezones: " & ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
            End Try
            ' Removals are raised only after a clean read. Updates below are raised for whatever
            ' was mapped, even after an error.
            If bRet Then
                allObjTimezones = GetDeletedRecords("timezones", objTimezones, True, Nothing)
                If allObjTimezones.Count > 0 Then
                    RaiseTimezonesRemoved(allObjTimezones)
                End If
            End If
            If objTimezones.Count > 0 Then
                RaiseTimezonesUpdated(objTimezones)
                objTimezones.Clear()
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Get Reader Groups: " & ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Expands every GMS time zone into interval records tied to local timezone ids. The local
    ''' timezones table is keyed by external_data, which GetTimeZones sets to the GMS name. If no
    ''' local time zones exist yet, it returns False and raises nothing.
    ''' </summary>
    Private Function GetTimeZoneIntervals() As Boolean
        Dim bRet As Boolean = True
        Dim lstAllTimeZoneIntervals As New List(Of BaseData)
        Dim lstTimeZones As ArrayList
        Try
            lstTimeZones = CardAccess.TimeZones.GetListOfAllTimeZones()
            Dim strQuery As String = "SELECT external_data, id FROM timezones WHERE external_id IS NOT NULL and deleted_at IS NULL"
            Dim htTimezones As Hashtable = New Hashtable()
            Dim dtTimezones As DataTable = g_dbConn.GetDataTableBySQL(strQuery, Nothing, Nothing, "")
            If dtTimezones Is Nothing OrElse dtTimezones.Rows.Count = 0 Then
                bRet = False
            Else
                For Each drTimezone As DataRow In dtTimezones.Rows
                    ' Maps GMS time-zone name to local timezone id. MapTimezoneIntervalData looks
                    ' names up here.
                    htTimezones.Item(drTimezone.Item("external_data")) = drTimezone.Item("id")
                Next

                For Each pass As Passport In lstTimeZones
                    Dim passTimezone As Timezone = CardAccess.TimeZones.GetTimezoneById(pass.ID)
                    ' bRet is shared by reference across the loop. Once one time zone fails to
                    ' map, intervals from every later time zone are dropped as well.
                    Dim lstUnwindedIntervals As List(Of BaseData) = MapTimezoneIntervalData(passTimezone, htTimezones, bRet)
                    If bRet Then
                        lstAllTimeZoneIntervals.AddRange(lstUnwindedIntervals)
                    End If
                Next
            End If
            If bRet Then
                Dim lstAllDeletedTimezoneIntervals As List(Of BaseData) = GetDeletedRecords("timezone_intervals", lstAllTimeZoneIntervals, True, Nothing)
                If lstAllDeletedTimezoneIntervals.Count > 0 Then
                    RaiseTimezoneIntervalsRemoved(lstAllDeletedTimezoneIntervals)
                End If
            End If
            If lstAllTimeZoneIntervals.Count > 0 Then
                RaiseTimezoneIntervalsUpdated(lstAllTimeZoneIntervals)
                lstAllTimeZoneIntervals.Clear()
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Get TimezoneIntervals: " & ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Reads every SITE_READER row as one reader record keyed by site and reader number.
    ''' </summary>
    Private Function GetReaders() As Boolean
        Dim bRet As Boolean = True
        Dim lstReaders As New List(Of BaseData)
        Try
            Dim strQuery As String = "SELECT * FROM SITE_READER"
            Dim dstb As DataSet = SqlDataAccess.ExecuteDataset(CommandType.Text, strQuery)
            If dstb IsNot Nothing Then
                If dstb.Tables(0) IsNot Nothing Then
                    For Each drRow As DataRow In dstb.Tables(0).Rows
                        ' bRet is passed by reference. After one mapping exception, that row and
                        ' all later rows are left out, and removal detection is skipped.
                        Dim readerData As ReaderData = CType(MapReaderData(drRow, bRet), ReaderData)
                        If Not readerData Is Nothing Then
                            If bRet Then
                                lstReaders.Add(readerData)
                            End If
                        End If
                    Next
                Else
                    bRet = False
                End If
            Else
                bRet = False
            End If

            If bRet Then
                Dim lstDeletedReaders As List(Of BaseData) = GetDeletedRecords("readers", lstReaders, True, Nothing)
                If lstDeletedReaders.Count > 0 Then
                    RaiseReadersRemoved(lstDeletedReaders)
                End If
            End If

            If lstReaders.Count > 0 Then
                RaiseReadersUpdated(lstReaders)
                lstReaders.Clear()
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Get Readers : " & ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.WARNING)
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Turns each distinct reader-group and access-group pairing from GMS into a group-reader
    ''' record. Local group, reader and timezone ids are resolved through three hashtables keyed by
    ''' prefixed external ids. A null local groups table returns False at once, and the Finally
    ''' block still closes the connection.
    ''' </summary>
    Private Function GetGroupReaders() As Boolean
        Dim bRet As Boolean = True
        Dim lstGroupsReaders As New List(Of BaseData)
        Dim dbConn As Common.DbConnection = Nothing
        Try
            ' One dedicated connection serves the three local lookups. It is always closed and
            ' released in Finally.
            dbConn = g_dbConn.CreateDbConnection("")
            dbConn.Open()
            Dim strQuery As String = " select distinct gr.GrgNo,SiteNo,ReaderNo,TZoneNo,ga.GagNo from GLOBALREADERGROUPCFG gr JOIN GLOBALACCESSGROUPCFG ga on ga.GrgNo=gr.GrgNo"
            Dim dstb As DataSet = SqlDataAccess.ExecuteDataset(CommandType.Text, strQuery)
            Dim htGroups As Hashtable = New Hashtable()
            Dim strQuery1 As String = "SELECT external_id, id FROM groups WHERE external_id IS NOT NULL and deleted_at IS NULL"
            Dim dtGroups As DataTable = g_dbConn.GetDataTableBySQL(strQuery1, dbConn, Nothing, "")
            If Not dtGroups Is Nothing Then
                If dtGroups.Rows.Count > 0 Then
                    For Each drGroup As DataRow In dtGroups.Rows
                        ' Maps prefixed external id to local id. The same pattern is used for
                        ' readers and time zones below.
                        htGroups.Item(drGroup.Item("external_id")) = drGroup.Item("id")
                    Next
                Else
                    bRet = False
                End If
            Else
                bRet = False
                Return False
            End If

            Dim strQuery2 As String = "SELECT external_id, id FROM readers WHERE external_id IS NOT NULL and deleted_at IS NULL"
            Dim htReaders As Hashtable = New Hashtable()
            Dim dtReader As DataTable = g_dbConn.GetDataTableBySQL(strQuery2, dbConn, Nothing, "")

            If Not dtReader Is Nothing AndAlso dtReader.Rows.Count > 0 Then
                For Each drReader As DataRow In dtReader.Rows
                    htReaders.Item(drReader.Item("external_id")) = drReader.Item("id")
                Next
            Else
                ' An empty local readers or timezones table marks the run as failed, but mapping
                ' still continues. Records then keep default ids for anything that could not be
                ' resolved.
                bRet = False
            End If

            Dim strQuery5 As String = "SELECT external_id, id FROM timezones WHERE external_id IS NOT NULL and deleted_at IS NULL"
            Dim htTimezones As Hashtable = New Hashtable()
            Dim dtTimezones As DataTable = g_dbConn.GetDataTableBySQL(strQuery5, dbConn, Nothing, "")
            If Not dtTimezones Is Nothing AndAlso dtTimezones.Rows.Count > 0 Then
                For Each drTimezones As DataRow In dtTimezones.Rows
                    htTimezones.Item(drTimezones.Item("external_id")) = drTimezones.Item("id")
                Next
            Else
                bRet = False
            End If

            ' Each GMS row becomes one group-reader record. Its external id is built from five
            ' columns in MapGroupReaders.
            For Each drgrp As DataRow In dstb.Tables(0).Rows
                Dim groupReader As GroupReaderData = CType(MapGroupReaders(drgrp, htGroups, htReaders, htTimezones, bRet), GroupReaderData)
                If Not groupReader Is Nothing Then
                    If bRet Then
                        lstGroupsReaders.Add(groupReader)
                    End If
                End If
            Next

            ' Removals are computed every time but raised only when bRet is True. Updates are
            ' raised regardless.
            Dim lstAllDeletedGroupReaders As List(Of BaseData) = GetDeletedRecords("groups_readers", lstGroupsReaders, True, Nothing)
            If lstAllDeletedGroupReaders.Count > 0 Then
                If bRet Then
                    RaiseGroupsReadersRemoved(lstAllDeletedGroupReaders)
                    lstAllDeletedGroupReaders.Clear()
                End If
            End If

            If lstGroupsReaders.Count > 0 Then
                RaiseGroupsReadersUpdated(lstGroupsReaders)
                lstGroupsReaders.Clear()
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Get Reader Groups: " & ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        Finally            'This last line of code runs regard less of what happens above
            If dbConn IsNot Nothing Then
                If dbConn.State <> ConnectionState.Closed Then
                    dbConn.Close()
                    dbConn.Dispose()
                End If
                dbConn = Nothing
            End If
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Raises badge types, badges and group memberships for cards. In partial mode, both GMS
    ''' queries are limited to the cards in lusers. A partial call with an empty lusers returns True
    ''' straight away, since there is nothing to send.
    ''' </summary>
    Private Function GetBadgesAndUserGroups(Optional bPartial As Boolean = False, Optional ByRef lusers As List(Of BaseData) = Nothing) As Boolean
        Dim bRet As Boolean = True
        Dim lstBadges As New List(Of BaseData)
        Dim lstBadgeTypes As New List(Of BaseData)
        Dim lstAllDeletedBadges As New List(Of BaseData)
        Dim lstAllDeletedBadgeTypes As New List(Of BaseData)
        Dim lstGroupsUsers As New List(Of BaseData)
        Dim lstAllDeletedGroupsUsers As New List(Of BaseData)
        Dim dbConn As Common.DbConnection = Nothing
        Dim strSQL As String = ""
        Dim htUsers As Hashtable = New Hashtable()
        Dim htBadgeTypes As Hashtable = New Hashtable()
        Dim htGroups As Hashtable = New Hashtable()

        Try
            dbConn = g_dbConn.CreateDbConnection("")
            dbConn.Open()
            Dim strQuery As String = sSQLBadgesPACOM

            If bPartial Then
                If lusers.Count = 0 Then  'nothing to create badges for
                    Return True
                End If
                ' Builds the IN list once from the users' external ids, doubling any quote. For
                ' ids A and B, the text grows to IN ('A','B',' and the last ",'" is cut off.
                ' Adding ")" then gives IN ('A','B').
                If String.IsNullOrEmpty(strSQL) Then
                    strSQL = strSQL + " WHERE dbo.fn_FormatCardnumber(ci.CardNumber) IN ('"
                    For Each user As BaseData In lusers
                        strSQL = strSQL & Replace(user.external_id, "'", "''") & "','"
                    Next
                    strSQL = If(strSQL.EndsWith(",'"), strSQL.Remove(strSQL.LastIndexOf(",'")), strSQL)
                    strSQL = strSQL & ")"
                End If
                strQuery = strQuery & strSQL
            End If
            ' The badge query runs against GMS, while users are read from the local table over the
            ' dedicated connection.
            Dim dstb As DataSet = SqlDataAccess.ExecuteDataset(CommandType.Text, strQuery)
            Dim strUquery As String = "SELECT external_id, id FROM users WHERE external_id IS NOT NULL "
            Dim dtUsers As DataTable = g_dbConn.GetDataTableBySQL(strUquery, dbConn, Nothing, "")

            If dtUsers IsNot Nothing AndAlso dtUsers.Rows.Count > 0 Then
                For Each draRow As DataRow In dtUsers.Rows
                    ' Maps prefixed user external id to local user id. MapBadgeData and
                    ' MapGroupUsersData use it to fill user_id.
                    htUsers.Item(draRow.Item("external_id")) = draRow.Item("id")
                Next
            End If

            ' One badge type is produced per badge row, so a type shared by several badges appears
            ' several times in the list. An empty badge result marks the run as failed.
            If dstb IsNot Nothing AndAlso dstb.Tables(0).Rows.Count > 0 Then
                For Each drRow As DataRow In dstb.Tables(0).Rows
                    Dim badgeType As BaseData = MapBadgeTypeData(drRow)
                    If Not badgeType Is Nothing Then
                        lstBadgeTypes.Add(badgeType)
                    End If
                Next
            Else
                bRet = False
            End If
            ' Badge-type removals need the full badge set, so they run only outside partial mode
            ' and after a clean read.
            If Not bPartial Then
                If bRet Then
                    lstAllDeletedBadgeTypes = GetDeletedRecords("badge_types", lstBadgeTypes, True, Nothing)
                    If lstAllDeletedBadgeTypes.Count > 0 Then
                        RaiseBadgeTypesRemoved(lstAllDeletedBadgeTypes)
                    End If
                End If
            End If
            If lstBadgeTypes.Count > 0 Then
                RaiseBadgeTypesUpdated(lstBadgeTypes)
                lstBadgeTypes.Clear()
            End If

            ' Walks the same badge rows a second time, now building the badge records.
            For Each drRow As DataRow In dstb.Tables(0).Rows
                Dim badge As BaseData = MapBadgeData(drRow, htUsers, htBadgeTypes)
                If Not badge Is Nothing Then
                    lstBadges.Add(badge)
                End If
            Next

            ' The membership table is also aliased ci, so the same WHERE clause built for badges
            ' fits here unchanged.
            Dim strUserGroupQuery As String = "SELECT dbo.fn_FormatCardnumber(CardNumber) as 'formattedCardNumber',cardNumber,GAGNo,FAGNo FROM CARDACCESSINFO ci"
            If bPartial Then
                If lusers.Count = 0 Then  'nothing to create badges for
                    Return True
                End If
                ' In partial mode strSQL is already filled from the badge query, so this block is
                ' skipped and that clause is reused.
                If String.IsNullOrEmpty(strSQL) Then
                    strSQL = strSQL + " WHERE dbo.fn_FormatCardnumber(ci.CardNumber) IN ('"
                    For Each user As BaseData In lusers
                        strSQL = strSQL & Replace(user.external_id, "'", "''") & "','"
                    Next
                    strSQL = If(strSQL.EndsWith(",'"), strSQL.Remove(strSQL.LastIndexOf(",'")), strSQL)
                    strSQL = strSQL & ")"
                End If
                strUserGroupQuery = strUserGroupQuery & strSQL
            End If
            dstb = SqlDataAccess.ExecuteDataset(CommandType.Text, strUserGroupQuery)

            Dim strGroupQuery As String = "SELECT external_id, id FROM groups WHERE external_id IS NOT NULL AND deleted_at IS NULL"
            Dim dtGroups As DataTable = g_dbConn.GetDataTableBySQL(strGroupQuery, dbConn, Nothing, "")

            If dtGroups IsNot Nothing AndAlso dtGroups.Rows.Count > 0 Then
                For Each drGroup As DataRow In dtGroups.Rows
                    ' Maps prefixed group external id (GAGNo) to local group id for
                    ' MapGroupUsersData.
                    htGroups.Item(drGroup.Item("external_id")) = drGroup.Item("id")
                Next
            End If

            If dstb IsNot Nothing AndAlso dstb.Tables(0).Rows.Count > 0 Then
                For Each drRow As DataRow In dstb.Tables(0).Rows
                    ' bRet is passed by reference. After one failed mapping, later memberships are
                    ' also dropped and removal detection is skipped.
                    Dim userGroups As BaseData = MapGroupUsersData(drRow, htUsers, htGroups, bRet)
                    If Not userGroups Is Nothing Then
                        If bRet Then
                            lstGroupsUsers.Add(userGroups)
                        End If
                    End If
                Next
            Else
                bRet = False
            End If
            ' Removals for badges and memberships are computed only in full mode and only after a
            ' clean run.
            If Not bPartial Then
                If bRet Then
                    lstAllDeletedBadges = GetDeletedRecords("badges", lstBadges, True, Nothing)
                    If lstAllDeletedBadges.Count > 0 Then
                        RaiseBadgesRemoved(lstAllDeletedBadges)
                    End If

                    lstAllDeletedGroupsUsers = GetDeletedRecords("groups_users", lstGroupsUsers, True, Nothing)
                    If lstAllDeletedGroupsUsers.Count > 0 Then
                        RaiseGroupsUsersRemoved(lstAllDeletedGroupsUsers)
                    End If
                End If
            End If
            ' Updates are raised even when bRet is False, with the records that were mapped.
            If lstBadges.Count > 0 Then
                RaiseBadgesUpdated(lstBadges)
                lstBadges.Clear()
            End If

            If lstGroupsUsers.Count > 0 Then
                RaiseGroupsUsersUpdated(lstGroupsUsers)
                lstGroupsUsers.Clear()
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Get Badges & User Groups: " & ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        Finally
            If dbConn IsNot Nothing Then
                If dbConn.State <> ConnectionState.Closed Then
                    dbConn.Close()
                    dbConn.Dispose()
                End If
                dbConn = Nothing
            End If
        End Try
        Return bRet
    End Function


    ''' <summary>
    ''' The cardholder is keyed by formatted card number, with the raw CardNumber kept in
    ''' external_data. HomePhone goes to telephone and OfficePhone to telephone_cell. Nothing is
    ''' returned only for a null row.
    ''' </summary>
    Private Function MapUserData(dr As DataRow) As BaseData
        Dim retData As UserData = Nothing

        If dr IsNot Nothing Then
            retData = New UserData()
            retData.first_name = NullToString(dr("FirstName"), "")
            retData.last_name = NullToString(dr("LastName"), "")
            retData.mi = NullToString(dr("MidleName"), "")
            retData.employee_no = NullToString(dr("PersonalID"), "")
            retData.telephone = NullToString(dr("HomePhone"), "")
            retData.telephone_cell = NullToString(dr("OfficePhone"), "")
            retData.address_line_1 = NullToString(dr("Street"), "")
            retData.address_city = NullToString(dr("City"), "")
            retData.address_zip = NullToString(dr("Zip"), "")
            retData.state = NullToString(dr("State"), "")
            retData.external_id = NullToString(dr("formattedCardNumber"), "")
            retData.external_data = NullToString(dr("CardNumber"), "")
        End If
        Return retData
    End Function

    ''' <summary>
    ''' Looks up the card through the API by formatted card number, then reads that cardholder's
    ''' photo file. Nothing is returned when the card is not found or RetrieveFileBytes returns
    ''' non-zero. m_clientContext must already be set by TestConnect.
    ''' </summary>
    Private Function MapPicture(dr As DataRow) As PictureData
        Dim pic As PictureData = Nothing
        Dim bytes As Byte() = Nothing
        Dim cardInfo As Pacom.GMS_API.AccessControl.AccessCard.CardInfo = m_clientContext.AccessCards.GetCardInfo(New Pacom.GMS_API.AccessControl.CardUniqueID(dr.Item("formattedCardNumber").ToString))
        If cardInfo IsNot Nothing Then
            Dim imageFile As New GmsCardholderPhotoFile(
                  New Pacom.GMS_API.AccessControl.Cardholder.CardholderID(cardInfo.CardID))
            Dim dtModified As DateTime
            If imageFile.RetrieveFileBytes(DateTime.MinValue, dtModified, bytes) = 0 Then
                pic = New PictureData()
                pic.external_id = NullToString(dr("formattedCardNumber"), "")
                pic.external_data = NullToString(dr("CardNumber"), "")
                pic.picture = bytes
                pic.employee_no = NullToString(dr("PersonalID"), "")
            End If
        End If
        Return pic
    End Function

    ''' <summary>
    ''' GAGNo becomes the external id, which matches the GAGNo values in the group-reader and
    ''' group-user queries.
    ''' </summary>
    Private Function MapGroupData(dr As DataRow) As BaseData
        Dim retData As GroupData = Nothing
        If dr IsNot Nothing Then
            retData = New GroupData()
            retData.external_id = NullToString(dr("GAGNo"), "")
            retData.name = NullToString(dr("Name"), "")
        End If
        Return retData
    End Function

    ''' <summary>
    ''' The GMS time-zone ID becomes the external id. The name is kept as external_data so
    ''' GetTimeZoneIntervals can find the local record by name.
    ''' </summary>
    Private Function MapTimezoneData(t As Passport) As BaseData
        Dim retData As TimezoneData = Nothing
        If t IsNot Nothing Then
            retData = New TimezoneData()
            retData.external_id = CStr(t.ID)
            retData.name = t.Name
            retData.external_data = t.Name
        End If
        Return retData
    End Function

    ''' <summary>
    ''' For each of the three shifts, collects the distinct time-range strings used across the week.
    ''' Each distinct range becomes one interval flagged with the days that use it. If Monday to
    ''' Friday use 08:00-17:00 and Saturday uses 09:00-12:00, the result is two intervals: Mon-Fri
    ''' and Saturday. A name missing from htTimeZones leaves timezone_id at -1.
    ''' </summary>
    Private Function MapTimezoneIntervalData(t As Timezone, htTimeZones As Hashtable, ByRef bRet As Boolean) As List(Of BaseData)
        Dim objTimezones As New List(Of BaseData)
        Dim iExternaltimeZoneId As Integer = -1
        Try
            If t IsNot Nothing Then
                If htTimeZones.ContainsKey(t.Name) Then
                    iExternaltimeZoneId = CInt(htTimeZones.Item(t.Name))
                End If

                Dim shifts As Shift() = {t.Shift1, t.Shift2, t.Shift3}
                For Each shift As Shift In shifts        'EVERY SHIFT
                    Dim arrTimePeriod As New ArrayList
                    ' Creating an Array of the Days of the week 
                    Dim arrDays As String() = {shift.Monday, shift.Tuesday, shift.Wednesday, shift.Thursday,
                       shift.Friday, shift.Saturday, shift.Sunday}
                    Dim timelist As New List(Of KeyValuePair(Of String, String))
                    ' Empty day entries are skipped, so a day without a time gets no interval.
                    For Each strTime As String In arrDays               'get unique times
                        If Not String.IsNullOrEmpty(strTime) Then
                            If Not arrTimePeriod.Contains(strTime) Then
                                arrTimePeriod.Add(strTime)
                            End If
                        End If
                    Next

                    For Each times As String In arrTimePeriod
                        Dim sTimes As String = GetDays(times, shift)                  'GET DOWN HERE DAYS FOR EACH VALID TIMEFRAME
                        timelist.Add(New KeyValuePair(Of String, String)(times, sTimes))
                    Next

                    For Each itm As KeyValuePair(Of String, String) In timelist
                        Dim objTimezoneInterval As New TimezoneIntervalData
                        objTimezoneInterval.external_id = t.Name & "_" & itm.Key
                        objTimezoneInterval.external_data = t.Name
                        objTimezoneInterval.timezone_id = iExternaltimeZoneId
                        ' Each range is split on "-" into start and end. Both are parsed onto a
                        ' fixed base date, so only the time of day matters. A range without "-"
                        ' throws, and the Catch then marks the run as failed.
                        Dim arrTimes() As String = itm.Key.Split("-"c)
                        objTimezoneInterval.start_time = DateTime.Parse("1970-01-01 " & arrTimes(0))
                        objTimezoneInterval.end_time = DateTime.Parse("1970-01-01 " & arrTimes(1))
                        objTimezoneInterval.monday = itm.Value.Contains("Monday")
                        objTimezoneInterval.tuesday = itm.Value.Contains("Tuesday")
                        objTimezoneInterval.wednesday = itm.Value.Contains("Wednesday")
                        objTimezoneInterval.thursday = itm.Value.Contains("Thursday")
                        objTimezoneInterval.friday = itm.Value.Contains("Friday")
                        objTimezoneInterval.saturday = itm.Value.Contains("Saturday")
                        objTimezoneInterval.sunday = itm.Value.Contains("Sunday")
                        objTimezones.Add(objTimezoneInterval)
                    Next
                Next
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Error Occured in Timezone Interval mapping!!" + ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        End Try
        ' After an exception, the intervals built before the failure are still returned, with bRet
        ' set to False.
        Return objTimezones
    End Function

    ''' <summary>
    ''' Returns the days whose shift string equals the given range as a ";"-separated string. For
    ''' 08:00-17:00 on Monday and Friday, it returns ";Monday;Friday", which the caller tests with
    ''' Contains.
    ''' </summary>
    Private Function GetDays(time As String, sh As Shift) As String
        Dim timezone As String = ""
        If time.Equals(sh.Monday) Then
            timezone &= ";Monday"
        End If
        If time.Equals(sh.Tuesday) Then
            timezone &= ";Tuesday"
        End If
        If time.Equals(sh.Wednesday) Then
            timezone &= ";Wednesday"
        End If
        If time.Equals(sh.Thursday) Then
            timezone &= ";Thursday"
        End If
        If time.Equals(sh.Friday) Then
            timezone &= ";Friday"
        End If
        If time.Equals(sh.Saturday) Then
            timezone &= ";Saturday"
        End If
        If time.Equals(sh.Sunday) Then
            timezone &= ";Sunday"
        End If
        Return timezone
    End Function

    ''' <summary>
    ''' The external id is SiteNo_ReaderNo, so site 2 and reader 5 give "2_5". MapGroupReaders and
    ''' MapActivityData rebuild the same form with the prefix to find local readers.
    ''' </summary>
    Private Function MapReaderData(dr As DataRow, ByRef bRet As Boolean) As BaseData
        Dim retData As ReaderData = Nothing
        Try
            If dr IsNot Nothing Then
                retData = New ReaderData
                retData.external_id = dr("SiteNo").ToString + "_" + dr("ReaderNo").ToString
                retData.name = dr("ReaderName").ToString
                retData.external_data = dr("SiteNo").ToString
                retData.external_data_2 = dr("ReaderNo").ToString
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Error Occured in Readers mapping!!" + ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        End Try
        Return retData
    End Function

    ''' <summary>
    ''' The external id joins GrgNo, GagNo, SiteNo, ReaderNo and TZoneNo with underscores, so 4, 9,
    ''' 2, 5 and 1 give "4_9_2_5_1". Group, reader and time-zone lookups add GetExternalIDPrefix
    ''' because the local tables store prefixed external ids. Ids that cannot be resolved keep their
    ''' defaults.
    ''' </summary>
    Private Function MapGroupReaders(dr As DataRow, htGroups As Hashtable, htReaders As Hashtable, htTimezones As Hashtable, bret As Boolean) As BaseData
        Dim retData As GroupReaderData = Nothing
        Dim sReaderString As String = ""
        Try
            If dr IsNot Nothing Then
                retData = New GroupReaderData
                retData.external_id = dr("GrgNo").ToString + "_" + dr("GagNo").ToString + "_" + dr("SiteNo").ToString + "_" + dr("ReaderNo").ToString + "_" + dr("TZoneNo").ToString
                retData.external_data = dr("GagNo").ToString

                sReaderString = GetExternalIDPrefix() & dr("SiteNo").ToString + "_" + dr("ReaderNo").ToString
                If htGroups.ContainsKey(GetExternalIDPrefix() & retData.external_data) Then
                    retData.group_id = CInt(htGroups.Item(GetExternalIDPrefix() & retData.external_data))
                End If
                If htReaders.ContainsKey(sReaderString) Then
                    retData.reader_id = CInt(htReaders.Item(sReaderString))
                End If
                ' A TZoneNo of 0 or less leaves timezone_id unset. Otherwise the number is matched
                ' against local timezone external ids, which come from GMS Passport IDs.
                If dr.Item("TZoneNo") IsNot Nothing AndAlso dr.Item("TZoneNo") > 0 Then
                    If htTimezones.ContainsKey(GetExternalIDPrefix() & dr.Item("TZoneNo").ToString) Then
                        retData.timezone_id = CInt(htTimezones.Item(GetExternalIDPrefix() & dr.Item("TZoneNo").ToString))
                    End If
                End If
            End If
        Catch ex As Exception
            bret = False
            RaiseLoggedEvent("Error Occured in Group Readers mapping!!" + ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        End Try
        Return retData
    End Function

    ''' <summary>
    ''' CStr throws on a DBNull type id or name, so such a row would fail its caller's Try.
    ''' </summary>
    Private Function MapBadgeTypeData(dr As DataRow) As BaseData
        Dim retData As BadgeTypeData = Nothing
        If dr IsNot Nothing Then
            retData = New BadgeTypeData
            retData.external_id = CStr(dr("CardTypeId"))
            retData.name = CStr(dr("CardTypeName"))
        End If
        Return retData
    End Function
    ''' <summary>
    ''' This function will create badges along with user details as these are same.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function MapBadgeData(dr As DataRow, htUsers As Hashtable, htBadgeTypes As Hashtable) As BaseData
        ' badge_no comes from CardCode and the printed number goes to external_data_2. Null
        ' validity dates become empty Nullable values. Any status other than "Valid" is copied
        ' into invalid.
        Dim retData As BadgeData = Nothing
        If dr IsNot Nothing Then
            retData = New BadgeData
            retData.external_id = dr("formattedCardNumber").ToString     'unique formatted cardnumber: 0/39836
            retData.external_data = dr("cardnumber").ToString
            retData.external_data_2 = dr("PrintedNo").ToString
            retData.badge_no = dr("CardCode").ToString
            retData.activation_date = CType(IIf(IsDBNull(dr("ValidDateFrom")), Nothing, dr("ValidDateFrom")), Nullable(Of DateTime))
            retData.expiration_date = CType(IIf(IsDBNull(dr("ValidDateTo")), Nothing, dr("ValidDateTo")), Nullable(Of DateTime))
            retData.facility_code = CStr(dr("Facility"))
            If Not dr("CardStatus").ToString.Equals("Valid") Then
                retData.invalid = CStr(dr("CardStatus"))
            End If
            ' user_id is resolved only when the prefixed formatted card number is in htUsers.
            ' LookupCardData passes Nothing, so it leaves user_id unset.
            If htUsers IsNot Nothing AndAlso htUsers.ContainsKey(GetExternalIDPrefix() & dr("FormattedCardNumber").ToString) Then
                retData.user_id = CInt(htUsers.Item(GetExternalIDPrefix() & dr("FormattedCardNumber").ToString))
            End If
            If htBadgeTypes IsNot Nothing AndAlso dr("CardTypeId") IsNot Nothing AndAlso dr.Item("CardTypeId") > 0 Then
                If htBadgeTypes.ContainsKey(dr.Item("CardTypeId")) Then
                    retData.badge_type_id = CInt(htBadgeTypes.Item("CardTypeId"))
                End If
            End If

        End If
        Return retData
    End Function

    ''' <summary>
    ''' The external id is GAGNo_formattedCardNumber, so each card has one membership per access
    ''' group. On an exception it returns Nothing and clears the caller's bRet.
    ''' </summary>
    Private Function MapGroupUsersData(dr As DataRow, htUsers As Hashtable, htGroups As Hashtable, ByRef bRet As Boolean) As BaseData
        Dim retData As GroupUserData = Nothing

        Try

            If dr IsNot Nothing Then
                retData = New GroupUserData
                retData.external_id = dr("GAGNo").ToString + "_" + dr("formattedCardNumber").ToString
                retData.external_data = dr("GAGNo").ToString
                If htUsers IsNot Nothing AndAlso htUsers.ContainsKey(GetExternalIDPrefix() & dr("formattedCardNumber").ToString) Then
                    retData.user_id = CInt(htUsers.Item(GetExternalIDPrefix() & dr("formattedCardNumber").ToString))
                End If
                If htGroups IsNot Nothing AndAlso dr("GAGNo") IsNot Nothing AndAlso dr.Item("GAGNo") > 0 Then
                    If htGroups.ContainsKey(GetExternalIDPrefix() & dr.Item("GAGNo").ToString) Then
                        retData.group_id = CInt(htGroups.Item(GetExternalIDPrefix() & dr.Item("GAGNo").ToString))
                    End If
                End If
            End If
        Catch ex As Exception
            retData = Nothing
            bRet = False
            RaiseLoggedEvent("Error Occured in Groups Users mapping!!" + ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        End Try
        Return retData
    End Function


    ''' <summary>
    ''' Builds one activity from either a LOGDATA row or a live card-access event, and the row takes
    ''' precedence when both are given. A card number of "0/0/0" yields Nothing. Times are converted
    ''' to UTC before use.
    ''' </summary>
    Private Function MapActivityData(dr As DataRow, htUsers As Hashtable, htBadges As Hashtable, dtReaders As DataTable, eventActivityObject As SolleFen.CardAccessEventInfo) As BaseData
        Dim retData As ActivityData = Nothing
        Dim sCardNo As String = ""
        Dim sSeqNo As String = ""
        Dim workTransaction As String = ""
        Dim sSiteNo As String = ""
        Dim sReaderNo As String = ""
        Dim dtTransTime As DateTime = DateTime.MinValue

        If dr IsNot Nothing Then
            sCardNo = dr("FormattedCardNumber").ToString
            sSeqNo = dr("SeqNo").ToString
            workTransaction = dr("Transaction").ToString
            sSiteNo = dr("SiteNumber").ToString
            sReaderNo = dr("ReaderNumber").ToString
            dtTransTime = NullToDate(dr("TransTime")).ToUniversalTime
        ElseIf eventActivityObject IsNot Nothing Then
            sCardNo = eventActivityObject.CardID
            workTransaction = [Enum].GetName(GetType(SolleFen.CardAccessEventInfo.tCatdTxnTypes), eventActivityObject.TxnType)
            sSiteNo = CStr(eventActivityObject.SiteNo)
            sReaderNo = CStr(eventActivityObject.ReaderNo)
            dtTransTime = NullToDate(eventActivityObject.TxnTime).ToUniversalTime

        End If
        If sCardNo.Equals("0/0/0") Then
            Return retData
        End If

        Try
            If dr IsNot Nothing OrElse eventActivityObject IsNot Nothing Then
                retData = New BadgeActivityData
                retData.external_data = sSeqNo
                retData.timestamp = dtTransTime
                retData.notes = workTransaction
                ' Entry counts as granted only when the transaction text is one of these four
                ' values. Any other text is a denial.
                Select Case retData.notes
                    Case "Valid card", "VALID_TXN", "Card duress", "DURESS"
                        retData.entry_granted = True
                    Case Else
                        retData.entry_granted = False
                End Select

                ' In this method htUsers and htBadges hold UserData and BadgeData objects (built
                ' in GetActivitiesFromDM), not bare ids.
                If htUsers IsNot Nothing AndAlso htUsers.ContainsKey(GetExternalIDPrefix() & sCardNo) Then
                    Dim userData As New UserData
                    userData = CType(htUsers.Item(GetExternalIDPrefix() & sCardNo), UserData)
                    retData.user_id = userData.id
                    retData.user_name = userData.last_name & ", " & userData.first_name
                End If
                If htBadges IsNot Nothing AndAlso htBadges.ContainsKey(GetExternalIDPrefix() & sCardNo) Then
                    Dim bdgData As New BadgeData
                    bdgData = CType(htBadges.Item(GetExternalIDPrefix() & sCardNo), BadgeData)

                    If sCardNo = "" Then
                        sCardNo = bdgData.external_id
                    End If

                    retData.badge_no = bdgData.badge_no
                    retData.badge_id = bdgData.id
                End If

                Dim sMapReaderID As String = sSiteNo & "_" & sReaderNo

                ' The external id is card_ticks_site_reader, with ticks from the UTC time.
                ' LookupTransactionData builds the same form to detect a repeated event.
                retData.external_id = sCardNo & "_" & retData.timestamp.Ticks & "_" & sMapReaderID

                ' A reader matching a door's exit side gives movement from zone_2 to zone_1. A
                ' match on the entry side gives zone_1 to zone_2. A reader matching neither leaves
                ' door, reader and zone fields unset.
                If Not dtReaders Is Nothing Then
                    Dim filter As String = "exitReader = '" & GetExternalIDPrefix() & sMapReaderID & "'"
                    Dim drs As DataRow() = dtReaders.Select(filter)
                    If drs.Length > 0 Then
                        retData.reader_id = CInt(drs(0)("exitReaderId"))
                        retData.reader_name = CStr(drs(0)("exitReaderName"))
                        retData.door_id = CInt(drs(0)("doorId"))
                        retData.zone_start_id = CInt(drs(0)("zone_2_id"))
                        retData.zone_end_id = CInt(drs(0)("zone_1_id"))
                        retData.zone_start_name = CStr(drs(0)("zone_2_name"))
                        retData.zone_end_name = CStr(drs(0)("zone_1_name"))
                    Else
                        filter = "entryReader = '" & GetExternalIDPrefix() & sMapReaderID & "'"
                        drs = dtReaders.Select(filter)
                        If drs.Length > 0 Then
                            retData.reader_id = CInt(drs(0)("entryReaderId"))
                            retData.reader_name = CStr(drs(0)("entryReaderName"))
                            retData.door_id = CInt(drs(0)("doorId"))
                            retData.zone_start_id = CInt(drs(0)("zone_1_id"))
                            retData.zone_end_id = CInt(drs(0)("zone_2_id"))
                            retData.zone_start_name = CStr(drs(0)("zone_1_name"))
                            retData.zone_end_name = CStr(drs(0)("zone_2_name"))
                        End If
                    End If
                Else
                    RaiseLoggedEvent("Cannot map reader!!", Ralvaria.Utilities.Logging.LOG_TYPE.WARNING)
                End If
            End If
        Catch ex As Exception
            retData = Nothing
            RaiseLoggedEvent("Error Occured in Activity mapping!!" + ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        End Try

        Return retData
    End Function

    ''' <summary>
    ''' Handles one live card-access event. If an activity with the same prefixed external id
    ''' already exists locally, lst is returned unchanged. Otherwise the event is mapped against
    ''' this reader's door rows, and it is added only when a local badge and user exist for the
    ''' card.
    ''' </summary>
    Public Function LookupTransactionData(eventActivityObject As CardAccessEventInfo, ByRef lst As List(Of BaseData), bRet As Boolean, conn As Common.DbConnection, trans As Common.DbTransaction, ByRef sErr As String) As List(Of BaseData)
        RaiseLoggedEvent("Processing CardAccess Event!!", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
        Try

            Dim dtWorkDate As DateTime = NullToDate(eventActivityObject.TxnTime)
            dtWorkDate = dtWorkDate.ToUniversalTime
            Dim dtTransactionTicks As Long = dtWorkDate.Ticks
            Dim sExternalActivityId As String = eventActivityObject.CardID & "_" & dtTransactionTicks & "_" & CStr(eventActivityObject.SiteNo) & "_" & CStr(eventActivityObject.ReaderNo)
            Dim sQuery As String = "SELECT * FROM badge_activities WHERE deleted_at IS NULL AND external_id = '" & Replace(GetExternalIDPrefix() & sExternalActivityId, "'", "''") & "'"
            Dim dtActivities As DataTable = g_dbConn.GetDataTableBySQL(sQuery, conn, trans, "")

            If dtActivities IsNot Nothing AndAlso dtActivities.Rows.Count > 0 Then
                bRet = True
                Return lst
            End If

            ' The reader key is prefix plus site and reader number, the same form MapReaderData
            ' stores.
            Dim sCurrentReader = GetExternalIDPrefix() & CStr(eventActivityObject.SiteNo) + "_" + CStr(eventActivityObject.ReaderNo)

            Dim sQuery2 As String = "select r_exit.external_id as exitReader, r_exit.id as exitReaderId,r_exit.name as exitReaderName,
      r_entry.external_id as entryReader,r_entry.id as entryReaderId,r_entry.name as entryReaderName,
      d.id as doorId,d.zone_1_id,d.zone_2_id,(select name from zones where id = d.zone_1_id) as zone_1_name,
     (select name from zones where id = d.zone_2_id) as zone_2_name from doors d
     left join readers r_entry on r_entry.id= d.external_entry_reader_id and r_entry.external_id is not null and r_entry.deleted_at is null
     left join readers r_exit on d.external_exit_reader_id = r_exit.id and r_exit.external_id is not null and r_exit.deleted_at is null where d.deleted_at is null and (r_exit.external_id='" & sCurrentReader & "' or r_entry.external_id='" & sCurrentReader & "')"

            Dim dtReaders As DataTable = g_dbConn.GetDataTableBySQL(sQuery2, conn, trans, "")

            ' The user and badge are looked up by the badge's prefixed external id, which is the
            ' event's card id.
            Dim sQuery3 As String = "SELECT users.id as userId,badges.id as badgeId,users.last_name+', '+users.first_name as userName,badges.badge_no FROM users join badges on badges.user_id=users.id 
	 where badges.external_id  = '" & Replace(GetExternalIDPrefix() & eventActivityObject.CardID, "'", "''") & "'"

            Dim dtUser As DataTable = g_dbConn.GetDataTableBySQL(sQuery3, conn, trans, "")

            Dim activityData As ActivityData = CType(MapActivityData(Nothing, Nothing, Nothing, dtReaders, eventActivityObject), ActivityData)
            If Not activityData Is Nothing AndAlso dtUser IsNot Nothing AndAlso dtUser.Rows.Count > 0 Then
                activityData.user_id = CInt(dtUser.Rows(0).Item("userId"))
                activityData.user_name = CStr(dtUser.Rows(0).Item("userName"))
                activityData.badge_id = CInt(dtUser.Rows(0).Item("badgeId"))
                activityData.badge_no = CStr(dtUser.Rows(0).Item("badge_no"))

                lst.Add(activityData)

            End If
        Catch ex As Exception
            bRet = False
            sErr = ex.Message
            RaiseLoggedEvent("Exception in CardAccess Event : " & ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        End Try
        Return lst
    End Function
    ''' <summary>
    ''' Handles one cardholder-change event for a card id. Three GMS lookups supply the cardholder
    ''' with picture, badges with badge types, and group memberships with groups. Records are
    ''' appended to lst and linked with BaseDataDependency entries naming the linking field. A
    ''' delete action stamps deleted_at with the current UTC time as text.
    ''' </summary>
    Public Function LookupCardData(cardId As String, ByRef lst As List(Of BaseData), bRet As Boolean, action As CardHolderEventInfo.tAction, ByRef sErr As String) As List(Of BaseData)
        Dim userData As BaseData = Nothing
        Dim picData As PictureData = Nothing
        RaiseLoggedEvent("Processing CardHolderDataChange Event!!", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
        Try
            Dim query1 As String = "SELECT dbo.fn_FormatCardnumber(CardNumber) As formattedCardNumber, CardNumber, LastName, FirstName, MidleName,PersonalID,Street,City,State,Zip,HomePhone,OfficePhone,dbo.fn_GetGmsDateTime(ModDate,ModTime) AS DateModified FROM carddetail WHERE dbo.fn_FormatCardnumber(CardNumber)= '" & Replace(cardId, "'", "''") & "'"
            Dim dstb As DataSet = SqlDataAccess.ExecuteDataset(CommandType.Text, query1)


            ' With no cardholder row, bRet becomes False, and every later add checks bRet, so
            ' nothing is appended for this card.
            If dstb Is Nothing OrElse dstb.Tables(0).Rows.Count < 1 Then
                bRet = False
            Else
                If dstb IsNot Nothing AndAlso dstb.Tables(0).Rows(0) IsNot Nothing Then
                    RaiseLoggedEvent("In ds!!", Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
                    userData = MapUserData(dstb.Tables(0).Rows(0))
                    picData = MapPicture(dstb.Tables(0).Rows(0))
                End If
            End If

            If Not userData Is Nothing Then
                If bRet Then
                    If action = CardHolderEventInfo.tAction.eDELETED Then
                        userData.deleted_at = CStr(Now.ToUniversalTime)
                    End If
                    lst.Add(userData)
                End If
            End If

            If Not picData Is Nothing Then
                If bRet Then
                    lst.Add(CType(picData, BaseData))
                    ' The picture is registered as a dependency of the cardholder through
                    ' picture_id.
                    CType(picData, BaseData).lstDependencies.Add(New BaseDataDependency("picture_id", userData, ""))
                End If
            End If

            Dim query2 As String = "SELECT dbo.fn_FormatCardnumber(ci.CardNumber) as 'formattedCardNumber'
  ,ci.CardNumber,ci.CardType,dbo.fn_GetGmsDateTime(ci.ValidDateFrom,0) as 'ValidDateFrom'
  ,dbo.fn_GetGmsDateTime(ci.ValidDateTo,0) as 'ValidDateTo',cst.Name as 'CardStatus'
  ,cd.CardCode,cd.IssueNo,cd.Facility,cd.PrintedNo,ct.Name as 'CardTypeName',ct.Id as 'CardTypeId' FROM CARDINFO ci
	JOIN cardcode cd on ci.CardNumber=cd.CardNumber
	JOIN cardstatustypes cst on ci.Status=cst.Id
	JOIN CARDTYPES ct on ci.CardType=ct.Id WHERE  dbo.fn_FormatCardnumber(ci.cardnumber)= '" & Replace(cardId, "'", "''") & "'"
            Dim dstb2 As DataSet = SqlDataAccess.ExecuteDataset(CommandType.Text, query2)
            If Not dstb2 Is Nothing AndAlso dstb2.Tables(0).Rows.Count > 0 Then
                For Each drRow As DataRow In dstb2.Tables(0).Rows
                    ' Badges are mapped without user or type tables. The link to the cardholder is
                    ' expressed by the user_id dependency instead.
                    Dim badgeData As BaseData = MapBadgeData(drRow, Nothing, Nothing)
                    Dim badgeTypeData As BaseData = MapBadgeTypeData(drRow)
                    If Not badgeData Is Nothing Then
                        If bRet Then
                            If action = CardHolderEventInfo.tAction.eDELETED Then
                                badgeData.deleted_at = CStr(Now.ToUniversalTime)
                            End If
                            lst.Add(badgeData)
                            userData.lstDependencies.Add(New BaseDataDependency("user_id", badgeData, ""))
                        End If
                    End If

                    If Not badgeTypeData Is Nothing Then
                        If bRet Then
                            lst.Add(badgeTypeData)
                            badgeTypeData.lstDependencies.Add(New BaseDataDependency("badge_type_id", badgeData, ""))
                        End If
                    End If

                Next
            Else
                bRet = False
            End If

            Dim query3 As String = "SELECT dbo.fn_FormatCardnumber(CardNumber) as 'formattedCardNumber',cardNumber,GLOBALACCESSGROUP.GAGNo,FAGNo,GLOBALACCESSGROUP.Name as Name FROM CARDACCESSINFO 
  JOIN GLOBALACCESSGROUP ON CARDACCESSINFO.GAGNo= GLOBALACCESSGROUP.GagNo WHERE dbo.fn_FormatCardnumber(CardNumber) = '" & Replace(cardId, "'", "''") & "'"
            Dim dstb3 As DataSet = SqlDataAccess.ExecuteDataset(CommandType.Text, query3)

            If Not dstb3 Is Nothing AndAlso dstb3.Tables(0).Rows.Count > 0 Then
                For Each drRow As DataRow In dstb3.Tables(0).Rows
                    Dim groupsUsersData As GroupUserData = CType(MapGroupUsersData(drRow, Nothing, Nothing, bRet), GroupUserData)
                    Dim groupsData As BaseData = MapGroupData(drRow)

                    If Not groupsUsersData Is Nothing Then
                        If bRet Then
                            If action = CardHolderEventInfo.tAction.eDELETED Then
                                groupsData.deleted_at = CStr(Now.ToUniversalTime)
                            End If
                            lst.Add(groupsUsersData)
                        End If

                    End If

                    If Not groupsData Is Nothing Then
                        If bRet Then
                            lst.Add(groupsData)
                        End If
                    End If
                    ' Each membership is linked to both its cardholder (user_id) and its group
                    ' (group_id).
                    userData.lstDependencies.Add(New BaseDataDependency("user_id", groupsUsersData, ""))
                    groupsData.lstDependencies.Add(New BaseDataDependency("group_id", groupsUsersData, ""))
                Next
            Else
                bRet = False
            End If
        Catch ex As Exception
            bRet = False
            sErr = ex.Message
            RaiseLoggedEvent("Exception in CardHolderDataChange Event : " & ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        End Try
        Return lst
    End Function
    ''' <summary>
    ''' Decodes the base64 text, deserializes it with BinaryFormatter through the
    ''' VersionDeserializer binder, and dispatches on the exact runtime type. Any other event type
    ''' is ignored and the method returns True. It returns False only when decoding or dispatch
    ''' throws; failures inside the lookups are logged and reported through sErr.
    ''' </summary>
    Public Function ProcessEvents(obj As Object, ByRef lst As List(Of BaseData), conn As Common.DbConnection, trans As Common.DbTransaction, ByRef sErr As String) As Boolean
        RaiseLoggedEvent("In Process Events!!", Ralvaria.Utilities.Logging.LOG_TYPE.WARNING)
        Dim bRet As Boolean = True

        Try
            Dim b As Byte() = Convert.FromBase64String(obj.ToString())
            Dim memStream As New MemoryStream(b)
            Dim binForm As New BinaryFormatter()
            binForm.Binder = New VersionDeserializer()
            Dim eventObject As Object = binForm.Deserialize(memStream)

            If eventObject.GetType().Equals(GetType(CardHolderEventInfo)) Then
                Dim eventCardObject As CardHolderEventInfo = CType(eventObject, CardHolderEventInfo)
                Dim lstCardData As New List(Of BaseData)
                lstCardData = LookupCardData(eventCardObject.CardID, lst, bRet, eventCardObject.ActionCode, sErr)
                ' The lookup methods append to lst and return that same list. The IsNot check
                ' keeps their records from being added a second time.
                If Not lstCardData Is Nothing AndAlso lstCardData IsNot lst Then
                    lst.AddRange(lstCardData)
                End If

            ElseIf eventObject.GetType().Equals(GetType(CardAccessEventInfo)) Then
                Dim lstActivities As New List(Of BaseData)
                Dim eventActivityObject As CardAccessEventInfo = CType(eventObject, CardAccessEventInfo)

                lstActivities = LookupTransactionData(eventActivityObject, lst, bRet, conn, trans, sErr)
                If Not lstActivities Is Nothing AndAlso lstActivities IsNot lst Then
                    lst.AddRange(lstActivities)
                End If
            End If

        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Error Occured in Events!!" + ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        End Try
        Return bRet
    End Function
    ''' <summary>
    ''' On every change notification, reads the whole event file line by line and passes each line
    ''' to ProcessEvents. All resulting records are raised in one batch, and activity repeats are
    ''' filtered by the external-id check in LookupTransactionData.
    ''' </summary>
    Public Sub OnChanged(source As Object, e As FileSystemEventArgs)
        Dim ServerErr As String = ""
        RaiseLoggedEvent("Event File Changed!!", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
        Dim bError As Boolean = False
        Try

            Dim lst As New List(Of BaseData)
            Using actualFile As StreamReader = New StreamReader(pathString)
                While Not actualFile.EndOfStream
                    Dim obj As Object = actualFile.ReadLine()
                    ' A line that fails is logged with its error, and reading continues with the
                    ' next line.
                    If Not ProcessEvents(obj, lst, Nothing, Nothing, ServerErr) Then
                        RaiseLoggedEvent("error processing file line: " + obj.ToString + vbCrLf + ServerErr, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
                    End If
                End While
            End Using

            If lst.Count > 0 Then
                RaiseMessageQueueDataChanged(lst)
            End If

            If bError Then
                If fsw IsNot Nothing Then
                    RemoveHandler fsw.Changed, AddressOf OnChanged
                    IO.File.WriteAllText(pathString, "")
                    AddHandler fsw.Changed, AddressOf OnChanged
                End If
            End If
        Catch ex As Exception
            bError = False
            RaiseLoggedEvent("Error in OnChanged Event " & ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        End Try
    End Sub

    ''' <summary>
    ''' Logs in with a new GMSOperator on each call. The client context is created only on the first
    ''' success, and later logins do not replace it. When Byte.Parse or the login call throws, the
    ''' message goes to sErr and the watcher is not set up.
    ''' </summary>
    Public Function TestConnect(ByRef sErr As String) As Boolean
        Dim bRet As Boolean = False
        Try
            ' Open the GMS Operator
            Dim oGMSOperator As New Operators.GMSOperator(Me.m_sUserName, Me.m_sPassword)
            Dim wsid As Byte = Byte.Parse(m_sWsid)
            If oGMSOperator.Login(wsid) = Operators.tLoginResult.Succeeded Then
                If m_clientContext Is Nothing Then
                    m_clientContext = New APIClientContext(oGMSOperator, "XPEApi")
                End If
                bRet = True
            End If
            ' Runs after any login attempt that did not throw, including one whose result was not
            ' Succeeded.
            AddWatcherForEventFile()
        Catch ex As Exception
            sErr = ex.Message
            bRet = False
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Pulls card transactions (fc=5) from LOGDATA that come after the SeqNo cursor and fall within
    ''' the last day, in time order. Card numbers are decoded by the database functions. Each row is
    ''' mapped through MapActivityData, and the results are raised as added activities. The cursor
    ''' moves to the highest SeqNo seen, but only when the pull succeeded.
    ''' </summary>
    Public Function GetActivitiesFromDM(sLastUpdate As String) As Boolean
        Dim bRet As Boolean = True
        Dim strWhereClause As String = ""
        Dim dsTrans As DataSet = Nothing
        Dim activititesAdded As New List(Of BaseData)
        Dim iRecordCount As Integer = -1
        Dim dbConn As Common.DbConnection = Nothing

        ' With cursor 100, rows 101, 102 and 105 are returned, and the cursor becomes 105
        ' afterwards.
        strWhereClause &= String.Format(" dbo.LOGDATA.SeqNo > '{0}'", m_iLastActivityID)
        Try
            dbConn = g_dbConn.CreateDbConnection("")
            dbConn.Open()
            Dim Query As String = "SELECT dbo.fn_GetCardnumberFromGmsMsg(dbo.LOGDATA.D2, dbo.LOGDATA.D3, dbo.LOGDATA.D10, dbo.LOGDATA.D11, 
                      dbo.LOGDATA.D12_15) AS CardNumber,dbo.fn_FormatCardnumber(dbo.fn_GetCardnumberFromGmsMsg(dbo.LOGDATA.D2, dbo.LOGDATA.D3, dbo.LOGDATA.D10, dbo.LOGDATA.D11, 
                      dbo.LOGDATA.D12_15)) AS FormattedCardNumber,
                      dbo.fn_GetGmsDateTime( dbo.logdata.YMD,dbo.LOGDATA.HMS) AS [TransTime], 
                      dbo.CASTS.MsgText AS [Transaction], dbo.LOGDATA.D9 + 1 AS [ReaderNumber], dbo.LOGDATA.A1A2 AS SiteNumber, dbo.LOGDATA.D8 AS AreaNo, 
                      dbo.LOGDATA.SeqNo, dbo.LOGDATA.YMD, dbo.LOGDATA.HMS, dbo.LOGDATA.D1
					  FROM dbo.LOGDATA 
					  LEFT JOIN dbo.CASTS ON dbo.CASTS.MsgNo = dbo.LOGDATA.D1 WHERE fc=5 AND dbo.fn_GetGmsDateTime(dbo.LOGDATA.YMD,dbo.LOGDATA.HMS) > '" & CStr(DateTime.Now.AddDays(-1)) & "' AND " & strWhereClause & " ORDER BY dbo.fn_GetGmsDateTime(YMD,HMS)"

            dsTrans = SqlDataAccess.ExecuteDataset(CommandType.Text, Query)

            Dim htUsers As Hashtable = New Hashtable()
            Dim struQuery As String = "SELECT external_id, id, last_name,first_name FROM users WHERE external_id IS NOT NULL "
            Dim dtUsers As DataTable = g_dbConn.GetDataTableBySQL(struQuery, dbConn, Nothing, "")
            If dtUsers IsNot Nothing AndAlso dtUsers.Rows.Count > 0 Then
                For Each draRow As DataRow In dtUsers.Rows
                    Dim userDt As New UserData
                    userDt.id = CInt(draRow.Item("id"))
                    userDt.first_name = CStr(draRow.Item("first_name"))
                    userDt.last_name = CStr(draRow.Item("last_name"))
                    userDt.external_id = CStr(draRow.Item("external_id"))
                    ' Keyed by the stored external id, which already carries the prefix.
                    ' MapActivityData adds the prefix to the card number before looking up here.
                    htUsers.Item(draRow.Item("external_id")) = userDt
                Next
            End If

            Dim htBadges As Hashtable = New Hashtable()
            Dim bdgsQuery As String = "SELECT external_data,external_id, id,badge_no FROM badges WHERE external_id IS NOT NULL "
            Dim dtBadges As DataTable = g_dbConn.GetDataTableBySQL(bdgsQuery, dbConn, Nothing, "")
            If dtBadges IsNot Nothing AndAlso dtBadges.Rows.Count > 0 Then
                For Each draBadgeRow As DataRow In dtBadges.Rows
                    Dim badgeDt As New BadgeData
                    badgeDt.id = CInt(draBadgeRow.Item("id"))
                    badgeDt.badge_no = CStr(draBadgeRow.Item("badge_no"))
                    badgeDt.external_id = CStr(draBadgeRow.Item("external_id"))
                    badgeDt.external_data = CStr(draBadgeRow.Item("external_data"))
                    htBadges.Item(draBadgeRow.Item("external_id")) = badgeDt
                Next
            End If

            ' A single door and reader table serves every transaction row, so each row is matched
            ' in memory rather than by its own query.
            Dim dtReaders As DataTable = g_dbConn.GetDataTableBySQL(sSQLReadersXPE, dbConn, Nothing, "")

            If Not dsTrans Is Nothing AndAlso dsTrans.Tables.Count > 0 Then
                For Each draRow As DataRow In dsTrans.Tables(0).Rows
                    ' iRecordCount starts at -1, so a pull with no rows never moves the cursor.
                    iRecordCount = Math.Max(iRecordCount, CInt(draRow.Item("SeqNo")))
                    Dim activityData As BaseData = MapActivityData(draRow, htUsers, htBadges, dtReaders, Nothing)
                    If Not activityData Is Nothing Then
                        activititesAdded.Add(activityData)
                    End If
                Next
            End If

            If bRet AndAlso activititesAdded.Count > 0 Then
                If m_bActivitiesFromDM Then
                    RaiseActivitiesAdded(activititesAdded)
                    RaiseLoggedEvent("Activities Added", Ralvaria.Utilities.Logging.LOG_TYPE.WARNING)
                End If
            End If

        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Error in Pacom UpdateActivities:" & ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        Finally
            If dbConn IsNot Nothing Then
                If dbConn.State <> ConnectionState.Closed Then
                    dbConn.Close()
                    dbConn.Dispose()
                End If
                dbConn = Nothing
            End If

        End Try
        ' The cursor is persisted only after a successful pull and only when it moves forward.
        If bRet AndAlso iRecordCount > m_iLastActivityID Then
            m_iLastActivityID = iRecordCount
            m_htSettings.Item("last_activity") = m_iLastActivityID
            RaiseTableStateChangedFromDataManager("last_activity", m_iLastActivityID)
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Picks the configured event file or the default and points a watcher at its directory. The
    ''' watcher is created only once, so a later change of path does not move an existing watcher.
    ''' The handler and filters are attached in StartWatchingTables.
    ''' </summary>
    Public Sub AddWatcherForEventFile()
        Try
            If String.IsNullOrEmpty(m_sEventLocationFile) Then
                pathString = pathDefaultString
            Else
                pathString = m_sEventLocationFile
            End If

            Dim sDirectory As String = Path.GetDirectoryName(Path.GetFullPath(pathString))

            If fsw Is Nothing Then
                fsw = New FileSystemWatcher(sDirectory)
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Exception in XML File : " & ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        End Try
    End Sub
    ''' <summary>
    ''' Shared by TestConnect (creation), StartWatchingTables and StopWatchingTables (handler), and
    ''' OnChanged.
    ''' </summary>
    Private fsw As FileSystemWatcher = Nothing

#Region "  Delegates  "
    Public Delegate Function BaseDataDelegateMapData(dr As Object) As BaseData
    Public Delegate Function BaseDataLookupTableDelegateMapData(dr As Object, conn As Common.DbConnection) As BaseData
    Public Delegate Sub DelegateRecordDeleted(lst As List(Of BaseData))
    Public Delegate Sub DelegateRecordsUpdated(lst As List(Of BaseData))
    Public Delegate Function GetDataDelegate() As IEnumerable
#End Region

    ''' <summary>
    ''' Numeric transaction statuses written as the access-type byte m_D1 in AddActivity. Only
    ''' eValidCard, eInvalidTimeZone, eCardBlocked, eExpiredCard, eCardNotProgrammed and
    ''' eCardUsageExpired are chosen there.
    ''' </summary>
    Public Enum eCardTxStatus
        eValidCard = 0
        eInvalidTimeZone = 2
        eInvalidReader = 3
        eCardBlocked = 4
        eExpiredCard = 5
        eInvalidDay = 8
        eCardNotProgrammed = 10
        eCardUsageExpired = 21
        eCardInvalid_DoorBlocked = 42
    End Enum

End Class
