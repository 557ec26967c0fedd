' Turns incoming SMS replies into muster activities or SOS alerts, switches the alert queue
' handler on or off from the alert-type settings, and reads badge activity from the database. Each
' SMS sender's phone number is looked up to find a user and badge. Muster replies are saved
' against the server's own reader and collected, then raised together in one ActivityCreated event
' after the connection has been closed. GetBadgeActivityDataTable builds a WHERE clause from a
' filter type, an ID list and free text, then hands it to GetActivitySQLForMainView.
' GetBadgeActivity wraps each resulting row as a BadgeActivityData.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.ServiceModel.Channels
Imports System.Data.Common
Imports XPressEntry
Imports Twilio
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Alerts

Partial Public Class cXPEServiceHost
    Implements IXPressEntryAPI, IXPressEntryAPICallbacks, IXPressEntryCommonAPI

    Public Sub TwilioXPressEntryMessageHandler(lst As List(Of SMSMessage)) Implements IXPressEntryCommonAPI.TwilioXPressEntryMessageHandler
        Dim lstActivities As New List(Of ActivityData)
        Dim sErr As String = ""
        ' A Nothing list returns before any connection is opened, so no event is raised.
        If lst Is Nothing Then
            Return
        End If
        Dim db As DbConnection = Nothing

        Try
            db = NewDBConnection(g_sConn, CType(-1, DB_TYPES))
            db.Open()
            Dim iServerReader As Integer
            Dim sReaderErr As String = ""
            'for now we map each Pathway back to the reader profile that is attached to the server - we could consider some kind of translation mapping later
            iServerReader = FindOrCreateServerReader(Nothing, Nothing, sReaderErr)
            For Each oSMS As SMSMessage In lst
                Dim iUserID As Integer = -1
                Dim sBadgeNo As String = ""
                Dim iBadgeID As Integer = -1
                Dim lstParameters As New List(Of DbParameter)
                lstParameters.Add(NewDbParameter("telephone_cell", DbType.String, oSMS.From, -1))
                ' Because of the LEFT JOIN, a user with no badge still yields one row with null
                ' badge columns; the NullTo helpers below turn these into -1 and an empty badge
                ' number.
                Dim dt1 As DataTable = GetDataTableBySQL("SELECT users.id, badges.badge_no, badges.id AS badge_id FROM users LEFT JOIN badges ON badges.user_id = users.id WHERE (telephone_cell = @telephone_cell) AND (users.deleted_at IS NULL) AND (badges.deleted_at IS NULL)",
                                           lstParameters, db, Nothing, sErr)
                If dt1 IsNot Nothing AndAlso dt1.Rows.Count > 0 Then
                    ' More than one row is logged but the first row is used anyway; a single user
                    ' holding two live badges also produces two rows and so also triggers this
                    ' message.
                    If dt1.Rows.Count > 1 Then
                        sErr = "Found more than one user with the phone number: " & oSMS.From
                        AddToAppSpecificDatabaseLog(sErr, LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
                    End If
                    iUserID = NullToInteger(dt1.Rows(0)("id"), -1)
                    sBadgeNo = NullToString(dt1.Rows(0)("badge_no"), "")
                    iBadgeID = NullToInteger(dt1.Rows(0)("badge_id"), -1)

                    Dim sUserName As String = GetFieldFromID(iUserID, "users", "name", "", db, Nothing, "id", "", True)
                    ' The zone comes from user_occupancy, matched on its id column against the
                    ' user id.
                    Dim iZoneID As Integer = CInt(GetFieldFromID(iUserID, "user_occupancy", "current_zone_id", "", db, Nothing, "id", "", True))
                    Dim iDoorID As Integer = -1

                    ' Matching is a case-insensitive substring test. Muster is checked first, so a
                    ' body holding both the muster and SOS texts counts as muster while
                    ' muster-on-SMS is enabled.
                    If oSMS.Body.ToLower.Contains(g_Settings.NotifyMusterResponse.ToLower) And g_Settings.EnableMusterOnSMS Then
                        Dim oMuster As New MusterActivityData
                        ' The mustering group is the one set on the reader profile of the server
                        ' reader.
                        Dim iGroupID As Integer = ExecuteScalarQuery("SELECT reader_profiles.mustering_group_id as mustering_group_id from readers left join reader_profiles on readers.profile_id=reader_profiles.id where readers.id = " & iServerReader, "", db, Nothing, "")
                        ' The SMS send time is converted to UTC before formatting, and the door
                        ' stays -1. Only activities that SaveMusterActivity reports as saved are
                        ' collected.
                        If SaveMusterActivity(iServerReader, iBadgeID, sBadgeNo, SQL_DATE(oSMS.DateSent.ToUniversalTime), iUserID, -1,
                                              sUserName, iZoneID, iDoorID, iGroupID, oMuster, oSMS.Body, db, Nothing, sErr) Then
                            lstActivities.Add(oMuster)
                        End If
                    ElseIf oSMS.Body.ToLower.Contains(g_Settings.NotifySOSResponse.ToLower) Then
                        'this is a request for help so universal alert pop-up, the alert will play a sound regardless
                        modAlerts.AddNewAlert("Incoming message from user", "User: " & sUserName & vbCrLf & "Message: " & oSMS.Body & vbCrLf & "Phone Number: " & oSMS.From, "Muster Message", ALERT_SOURCE_TYPES.SYSTEM, False, -1)

                    End If
                End If
            Next
        Catch ex As Exception
            ' Any exception ends the rest of the batch, but activities collected before it are
            ' still raised below.
            sErr = ex.Message
            AddToAppSpecificDatabaseLog(sErr, LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
        Finally
            If db IsNot Nothing Then
                If db.State = ConnectionState.Open Then
                    db.Close()
                End If
                db = Nothing
            End If
        End Try
        ' The event is raised only after the connection is closed, and only when at least one
        ' muster activity was saved.
        If lstActivities.Count > 0 Then
            RaiseEvent ActivityCreated(lstActivities)
        End If
    End Sub

    Public Sub EnableOrUpdateAlertQueueManager(db As cDb) Implements IXPressEntryCommonAPI.EnableOrUpdateAlertQueueManager
        ' The handler is wanted while any of the four alert types differs from -1. It is created
        ' only once, with its event handlers attached at that moment. When all four are -1, an
        ' existing handler is closed.
        If g_Settings.AlertTypeOnMuster <> -1 Or g_Settings.AlertTypeOnRFIDError <> -1 Or g_Settings.AlertTypeOnDataManagerError <> -1 Or g_Settings.AlertTypeOnPanic <> -1 Then
            If g_alertQueueHandler Is Nothing = True Then
                g_alertQueueHandler = New modAlerts.AlertQueueHandler(db)
                AddAlertEventHandlers()
            End If
        Else
            If g_alertQueueHandler Is Nothing = False Then
                CloseAlertQueueHandler()
            End If
        End If
    End Sub

    Public Function GetBadgeActivityDataTable(filterType As ApplicationDataTypes, lstFilterIDS As List(Of Integer), sFilterText As String, dMoreRecentThan As Date, iLimit As Integer,
                                    iOffset As Integer, ByRef sErr As String) As DataTable Implements IXPressEntryAPI.GetBadgeActivityDataTable
        WriteLog("GetBadgeActivityDataTable", LOG_TYPE.VERBOSE, LOG_SOURCE.SERVICE)
        Dim sSQL As String = ""

        Dim sIDSList As String = ""
        ' IDs are joined into a comma list; for example {3, 7} gives "3,7" after the trailing
        ' comma is trimmed.
        For Each i As Integer In lstFilterIDS
            sIDSList &= i & ","
        Next
        sIDSList = sIDSList.TrimEnd(","c)
        Select Case filterType
            Case ApplicationDataTypes.ItemTypeDoor
                sSQL = "WHERE door.id IN (" & sIDSList & ")"
            Case ApplicationDataTypes.ItemTypeReader
                sSQL = "WHERE reader.id IN (" & sIDSList & ")"
            Case ApplicationDataTypes.ItemTypeZone
                ' Passing -1 among the zone IDs leaves the zone clause out entirely.
                If lstFilterIDS.Contains(-1) = False Then  'don't filter on zones if passing in -1 (unassigned), we want to return all activities that have no assigned zones
                    sSQL = "WHERE (end_zone.id IN (" & sIDSList & ") OR z1.id IN (" & sIDSList & "))"
                End If
        End Select
        If sFilterText <> "" Then
            ' Free text is turned into SQL by GetActivitySQLFilterText and combined with any
            ' existing clause using AND.
            Dim sFilterSQL As String = CStr(GetActivitySQLFilterText(sFilterText))
            If sSQL.TrimStart(" "c).StartsWith("WHERE") = False Then
                sSQL = " WHERE " & sFilterSQL
            End If
            sSQL &= " AND " & sFilterSQL
        End If
        ' GetActivitySQLForMainView adds the date cutoff, limit and offset around the clause built
        ' so far.
        sSQL = GetActivitySQLForMainView(sSQL, dMoreRecentThan, iLimit, iOffset)
        ' No connection is passed, and any query error comes back through sErr.
        Dim dt As DataTable = GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
        If dt Is Nothing Then
            Return Nothing
        End If
        dt.TableName = "badge_activities"
        Return dt
    End Function

    Public Function GetBadgeActivity(filterType As ApplicationDataTypes, lstFilterIDS As List(Of Integer), sFilterText As String, dMoreRecentThan As Date, iLimit As Integer,
                                    iOffset As Integer, ByRef sErr As String) As List(Of ActivityData) Implements IXPressEntryAPI.GetBadgeActivity
        ' When the query fails this returns Nothing, and sErr holds the error set by the data
        ' table call.
        Dim dt As DataTable = GetBadgeActivityDataTable(filterType, lstFilterIDS, sFilterText, dMoreRecentThan, iLimit, iOffset, sErr)
        If dt Is Nothing Then
            Return Nothing
        End If

        dt.TableName = "badge_activities"
        Dim lstActivities As New List(Of ActivityData)
        For Each row As DataRow In dt.Rows
            ' One BadgeActivityData is built per row, keeping the row order returned by the query.
            lstActivities.Add(New BadgeActivityData(row, True))
        Next
        Return lstActivities
    End Function

End Class
