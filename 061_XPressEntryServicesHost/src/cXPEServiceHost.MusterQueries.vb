' Serves the muster API: lists of scanned users and recent activity, scanned counts, combined
' scanned and missing counts, and a cancel that soft-deletes unfinished muster rows. Both list
' methods build their SQL through BuildMusterSQL with the SCANNED_USERS type and turn each row
' into a MusterActivityData. Unfinished muster data means rows with muster_id NULL and deleted_at
' NULL. A site ID above 0 narrows a query to that site, while 0 or less covers every site.
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Utilities
Imports System.ServiceModel.Channels
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Ralvaria.Alerts
Imports XPressEntry
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.Models
Imports XPressEntryServicesHost.modXpressEntry
Imports Ralvaria.Rfid
Imports XPressReports

Partial Public Class cXPEServiceHost
    Implements IXPressEntryAPI
    Implements IXPressEntryAPICallbacks
    Implements IXPressEntryCommonAPI

#Region "Service API Functions"

#Region "Alarms"

#End Region

#Region "Muster"


    Public Function GetScannedMusterUsers(iMusterSiteID As Integer, sFilter As String, iLimit As Integer, ByRef sErr As String) As List(Of MusterActivityData) Implements IXPressEntryAPI.GetScannedMusterUsers
        WriteLog("GetScannedMusterUsers : " & iMusterSiteID, Logging.LOG_TYPE.DEBUG, Logging.LOG_SOURCE.Service)
        Dim dt As DataTable
        ' sFilter fills both filter slots and the extra-WHERE slot is empty; the -1 and True
        ' arguments are passed as they stand. Query error text comes back through sErr.
        dt = modDatabase.GetDataTableBySQL(BuildMusterSQL(MUSTER_INFO_TYPE.SCANNED_USERS, sFilter, sFilter, "", iLimit, -1, iMusterSiteID, True), Nothing, Nothing, sErr)

        Dim users As List(Of MusterActivityData) = Nothing

        ' A failed query gives Nothing, while a query with no rows gives an empty list, so callers
        ' can tell the two cases apart.
        If dt IsNot Nothing Then
            users = New List(Of MusterActivityData)
            For Each dr As DataRow In dt.Rows
                users.Add(New MusterActivityData(dr))
            Next
        Else
            users = Nothing
        End If
        Return users

    End Function

    ''' <summary>
    ''' delete all un-finished muster data under the given site or everywhere
    ''' </summary>
    ''' <param name="iMusterSiteID">leave 0 to cancel all in progress musters</param>
    Public Sub CancelMuster(iMusterSiteID As Integer) Implements IXPressEntryAPI.CancelMuster
        Dim sWhere As String = "WHERE muster_id IS NULL AND deleted_at IS NULL"
        ' A site ID of 0 or less adds no filter, so every unfinished muster on every site is
        ' cancelled.
        If iMusterSiteID > 0 Then sWhere &= $" AND (muster_site_id = {iMusterSiteID})"
        ' Rows are soft-deleted by stamping deleted_at, so they drop out of every query here that
        ' filters on deleted_at IS NULL.
        Dim sSQL As String = "UPDATE muster_activities SET deleted_at=NOW(), updated_at=NOW()" & sWhere
        Dim sErr As String = ""
        modDatabase.ExecuteNonQuery(sSQL, sErr, Nothing, Nothing, 0)

    End Sub

    ''' <summary>
    ''' Get the number or scanned users for the given muster site or all users if 0
    ''' </summary>
    ''' <param name="iMusterSiteID"></param>
    Public Function GetScannedCount(iMusterSiteID As Integer) As Integer Implements IXPressEntryAPI.GetScannedCount

        Dim sWhereSite As String = ""
        If iMusterSiteID > 0 Then
            sWhereSite &= $" AND (m1.muster_site_id = {iMusterSiteID}) "
        End If
        ' Adds two distinct counts that both skip 'MUSTER, START' marker rows and rows whose
        ' zone_end_id is not a live zone. The first counts user_id for known users (user_id > 0),
        ' the second counts badge_no for unknown badges (user_id = -1). If users 5 and 7 are each
        ' scanned twice and one unknown badge is scanned once, the result is 2 + 1 = 3. The LEFT
        ' JOIN to users removes no rows.
        Return modDatabase.ExecuteScalarQuery("SELECT (
              SELECT COUNT(DISTINCT(m1.user_id)) FROM muster_activities m1 LEFT JOIN users ON users.id = m1.user_id AND users.deleted_at IS NULL 
              WHERE m1.muster_id Is NULL And (select id from zones where zones.deleted_at IS NULL AND zones.id=m1.zone_end_id) IS NOT NULL AND m1.deleted_at IS NULL 
              AND (m1.user_id > 0 AND m1.user_name <> 'MUSTER, START') " & sWhereSite & "
            ) 
           + 
              (SELECT COUNT(DISTINCT(m1.badge_no)) FROM muster_activities m1 LEFT JOIN users ON users.id = m1.user_id AND users.deleted_at IS NULL 
              WHERE m1.muster_id Is NULL And (select id from zones where zones.deleted_at IS NULL AND zones.id=m1.zone_end_id) IS NOT NULL AND m1.deleted_at IS NULL 
              AND (m1.user_id = -1 AND m1.user_name <> 'MUSTER, START') " & sWhereSite & ") as result",
            "", Nothing, Nothing, "")
    End Function
    Public Function GetMusterActivities(iMusterSiteID As Integer, dMoreRecentThan As Date, iLimit As Integer, ByRef sErr As String) As List(Of MusterActivityData) Implements IXPressEntryAPI.GetMusterActivities
        Dim sWhere As String = ""
        ' Both branches drop fractional seconds from the cutoff. SQLite compares through
        ' datetime(), and other engines compare through CAST AS DATETIME.
        If modDatabase.g_iConnType = modDatabase.DB_TYPES.SQLITE Then
            sWhere = "timestamp >= datetime('" & dMoreRecentThan.ToString("yyyy-MM-dd HH:mm:ss") & "')"
        Else
            sWhere = "timestamp >= CAST('" & dMoreRecentThan.ToString("yyyy-MM-dd HH:mm:ss") & "' AS DATETIME)"
        End If

        WriteLog("GetMusterActivities : " & iMusterSiteID & " - " & sWhere, Logging.LOG_TYPE.DEBUG, Logging.LOG_SOURCE.Service)
        ' The time condition goes in the extra-WHERE slot, and both filter slots are left empty.
        Dim dt As DataTable = modDatabase.GetDataTableBySQL(BuildMusterSQL(MUSTER_INFO_TYPE.SCANNED_USERS, "", "", sWhere, iLimit, -1, iMusterSiteID, True), Nothing, Nothing, sErr)
        Dim users As List(Of MusterActivityData) = Nothing

        ' As in GetScannedMusterUsers, Nothing means the query failed and an empty list means it
        ' found no rows.
        If dt IsNot Nothing Then
            users = New List(Of MusterActivityData)
            For Each dr As DataRow In dt.Rows
                users.Add(New MusterActivityData(dr))
            Next
        Else
            users = Nothing
        End If
        Return users
    End Function

    Public Function GetMusterCounts(iMusterSiteID As Integer, ByRef iScannedCount As Integer, ByRef iMissingCount As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.GetMusterCounts
        Dim bReturn As Boolean = False
        WriteLog("GetMusterCounts", Logging.LOG_TYPE.DEBUG, Logging.LOG_SOURCE.Service)
        Try

            ' The scanned count is taken before the missing count. If GetUnscannedCount throws,
            ' iScannedCount keeps its new value even though the method returns False.
            iScannedCount = GetScannedCount(iMusterSiteID)
            iMissingCount = GetUnscannedCount(iMusterSiteID)

            bReturn = True

        Catch ex As Exception
            sErr = GetExceptionText(ex, 25)
            bReturn = False
        End Try
        Return bReturn
    End Function


#End Region

#End Region


End Class
