' Loads muster sites together with their child zone and reader lists, and provides two private
' permission checks. GetMusterSites reads every non-deleted site in name order, then runs three
' more queries for each site, for its muster-to zones, monitored zones and readers, and attaches
' the results to the site object. The permission checks let any call made outside a WCF request
' through. Otherwise they decide from the role that GetLoggedInRole returns, and they fill sErr
' with a reason when they refuse.
Imports Ralvaria.Controls
Imports Microsoft.Diagnostics.Runtime
Imports System.Security.Cryptography.X509Certificates
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.IdentityModel.Selectors
Imports System.IdentityModel.Tokens
Imports XPressEntry
Imports System.ComponentModel
Imports Ralvaria.DatabaseSync
Imports XPressBadge.Controls
Imports System.IO.Compression
Imports Ralvaria.Forms
Imports System.Drawing.Printing
Imports Ralvaria.ScheduleTimer
Imports System.Text.RegularExpressions
Imports System.Data.Common
Imports Twilio.Api
Imports XPressReportsBackend
Imports Ralvaria.Alerts

Partial Public Class cXPEServiceHost
    Implements IXPressEntryAPI, IXPressEntryAPICallbacks, IXPressEntryCommonAPI

    Public Function GetMusterSites(ByRef sErr As String) As System.Collections.Generic.List(Of MusterSiteData) Implements IXPressEntryAPI.GetMusterSites
        WriteLog("GetMusterSites", Logging.LOG_TYPE.DEBUG, Logging.LOG_SOURCE.API)
        Dim lRet As List(Of MusterSiteData) = Nothing
        ' Returns Nothing when the site query fails; a query with no rows gives an empty list.
        Dim dt As DataTable = GetDataTableBySQL("SELECT * from muster_sites where deleted_at IS NULL order by name ASC", Nothing, Nothing, sErr)
        If Not dt Is Nothing Then
            lRet = New List(Of MusterSiteData)
            For Each dr As DataRow In dt.Rows
                Dim cMusterSite As MusterSiteData = New MusterSiteData(dr)
                Dim lMusterSitesMusterToZones = New List(Of MusterSitesMusterToZonesData)
                ' Each site costs three child queries, so two sites mean 1 + 2 × 3 = 7 queries in
                ' all. Every query passes the same sErr.
                Dim muster_site_musters_to_zones_dt = GetDataTableBySQL("SELECT * FROM muster_sites_muster_to_zones WHERE deleted_at IS NULL AND muster_site_id=" & cMusterSite.id, Nothing, Nothing, sErr)
                ' A failed or empty child query leaves its list empty rather than Nothing, so each
                ' site always ends up with three non-Nothing lists.
                If Not muster_site_musters_to_zones_dt Is Nothing AndAlso muster_site_musters_to_zones_dt.Rows.Count > 0 Then
                    For Each muster_site_muster_to_zone_row As DataRow In muster_site_musters_to_zones_dt.Rows
                        Dim muster_site_muster_to_zone As MusterSitesMusterToZonesData = New MusterSitesMusterToZonesData(muster_site_muster_to_zone_row)
                        lMusterSitesMusterToZones.Add(muster_site_muster_to_zone)
                    Next
                End If
                Dim lMusterSitesMonitoredZones = New List(Of MusterSitesMonitoredZonesData)
                Dim muster_site_monitored_zone_dt = GetDataTableBySQL("SELECT * FROM muster_sites_monitored_zones WHERE deleted_at IS NULL AND muster_site_id=" & cMusterSite.id, Nothing, Nothing, sErr)
                If Not muster_site_monitored_zone_dt Is Nothing AndAlso muster_site_monitored_zone_dt.Rows.Count > 0 Then
                    For Each muster_site_muster_to_zone_row As DataRow In muster_site_monitored_zone_dt.Rows
                        Dim muster_site_muster_to_zone As MusterSitesMonitoredZonesData = New MusterSitesMonitoredZonesData(muster_site_muster_to_zone_row)
                        lMusterSitesMonitoredZones.Add(muster_site_muster_to_zone)
                    Next
                End If
                Dim lMusterSitesReaders = New List(Of MusterSitesReaderData)
                Dim muster_site_readers_dt = GetDataTableBySQL("SELECT * FROM muster_sites_readers WHERE deleted_at IS NULL AND muster_site_id=" & cMusterSite.id, Nothing, Nothing, sErr)
                If Not muster_site_readers_dt Is Nothing AndAlso muster_site_readers_dt.Rows.Count > 0 Then
                    For Each muster_site_muster_to_zone_row As DataRow In muster_site_readers_dt.Rows
                        Dim muster_site_muster_to_zone As MusterSitesReaderData = New MusterSitesReaderData(muster_site_muster_to_zone_row)
                        lMusterSitesReaders.Add(muster_site_muster_to_zone)
                    Next
                End If
                ' The lists are attached only after all three child queries for this site have
                ' run.
                cMusterSite.lMusterSitesMusterToZones = lMusterSitesMusterToZones
                cMusterSite.lMusterSitesMonitoredZones = lMusterSitesMonitoredZones
                cMusterSite.lMusterSitesReaders = lMusterSitesReaders
                lRet.Add(cMusterSite)
            Next
        End If
        Return lRet
    End Function
    Private Function CanUserEditData(ByRef sErr As String) As Boolean

        ' With no OperationContext the call did not come through a WCF request, so in-process
        ' callers skip the role check.
        If OperationContext.Current Is Nothing Then
            'this is running from inside the host, so allow it
            Return True
        End If

        Dim loggedInRole As LoggedInUserRoleData = GetLoggedInRole()
        ' A missing role for the caller is treated as a refusal.
        If loggedInRole Is Nothing Then
            sErr = "Could not Retrieve Logged In User"
            Return False
        Else
            Dim bCanEdit As Boolean = loggedInRole.CanEdit()
            ' sErr is written only on refusal; on success it keeps whatever value the caller
            ' passed in.
            If Not bCanEdit Then
                sErr = "User Cannot Edit Data"
            End If
            Return bCanEdit
        End If
    End Function

    Private Function UseUserAdmin(ByRef sErr As String) As Boolean

        ' Follows the same in-process rule as CanUserEditData.
        If OperationContext.Current Is Nothing Then
            'this is running from inside the host, so allow it
            Return True
        End If

        Dim loggedInRole As LoggedInUserRoleData = GetLoggedInRole()
        If loggedInRole Is Nothing Then
            sErr = "Could not Retrieve Logged In User"
            Return False
        Else
            ' Follows the same pattern as CanUserEditData, but the role check is IsAdmin instead
            ' of CanEdit.
            Dim bCanEdit As Boolean = loggedInRole.IsAdmin()
            If Not bCanEdit Then
                sErr = "User Is Not an Admin"
            End If
            Return bCanEdit
        End If
    End Function

End Class
