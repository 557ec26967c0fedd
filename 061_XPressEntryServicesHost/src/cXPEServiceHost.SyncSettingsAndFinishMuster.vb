' Relays host notifications to each registered callback client and then raises the matching local
' event. The notifications cover handheld device counts, sync status, data updated by the data
' manager or an import, saved settings and UDF lists. Clients come from connectedClients.Values,
' each a key/value pair holding the callback. Sync status changes and data updates also refresh
' the cached versions response. UDF changes first replace the shared g_UDF list under
' g_UDFLockObject. Finishing a muster, whether through the API or the HTTP server, ends by
' signalling that zone occupancies changed.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports Ralvaria.Utilities
Imports Ralvaria.Models
Imports XPressEntry
Imports Ralvaria.DatabaseSync
Imports System.Web.Mail
Imports Twilio.Api
Imports System.Security.Cryptography.X509Certificates
Imports Ralvaria.SecurityTokens
Imports Ralvaria.Email
Imports Ralvaria.RFID
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Encryption


Partial Public Class cXPEServiceHost

    Implements IXPressEntryAPI, IXPressEntryAPICallbacks, IXPressEntryCommonAPI

    Public Sub HandheldSetupNumberDevicesChanged(iCount As Integer) Implements IXPressEntryAPI.HandheldSetupNumberDevicesChanged, IXPressEntryAPICallbacks.HandheldSetupNumberDevicesChanged

        ' Each client call has its own Try so that one failing or disconnected client does not
        ' stop the others. Errors are dropped and the client stays registered. The local event is
        ' raised only after every client has been tried.
        For Each client As KeyValuePair(Of String, IXPressEntryAPICallbacks) In connectedClients.Values
            Try

                client.Value.HandheldSetupNumberDevicesChanged(iCount)

            Catch ex As Exception

            End Try
        Next

        RaiseEvent OnHandheldSetupNumberDevicesChanged(iCount)

    End Sub

    ''' <summary>
    ''' Uses the same per-client fan-out as the device count change: clients are pushed first, then
    ''' the local event is raised, then the cache refresh runs.
    ''' </summary>
    Public Sub SyncStatusChange(DMGuid As Guid, st As modXPEModelDataTypes.SyncType, bRunning As Boolean, bupdatedone As Boolean) Implements IXPressEntryAPI.SyncStatusChange, IXPressEntryAPICallbacks.SyncStatusChange

        For Each client As KeyValuePair(Of String, IXPressEntryAPICallbacks) In connectedClients.Values
            Try

                client.Value.SyncStatusChange(DMGuid, st, bRunning, bupdatedone)

            Catch ex As Exception

            End Try
        Next

        RaiseEvent OnSyncStatusChange(DMGuid, st, bRunning, bupdatedone)

        ' oXPEService can be Nothing here, so the cached versions are refreshed only when it is
        ' set.
        If oXPEService IsNot Nothing Then
            oXPEService.UpdateCachedVersionsResponse()
        End If

    End Sub

    Public Sub DataUpdatedFromDataManagerOrImport(ht As Hashtable) Implements IXPressEntryAPI.DataUpdatedFromDataManagerOrImport, IXPressEntryAPICallbacks.DataUpdatedFromDataManagerOrImport

        For Each client As KeyValuePair(Of String, IXPressEntryAPICallbacks) In connectedClients.Values
            Try

                client.Value.DataUpdatedFromDataManagerOrImport(ht)

            Catch ex As Exception

            End Try
        Next

        RaiseEvent OnDataUpdatedFromDataManagerOrImport(ht)

        ' This is the class's own cache refresh, run with no Nothing check, after every client and
        ' local handler has been notified.
        UpdateCachedVersionsResponse()

    End Sub

    ''' <summary>
    ''' The settings object is only relayed to clients and local handlers. Nothing in this method
    ''' reconfigures the host from it.
    ''' </summary>
    Public Sub SettingsSaved(settings As cSettingsVariables) Implements IXPressEntryAPI.SettingsSaved, IXPressEntryAPICallbacks.SettingsSaved

        For Each client As KeyValuePair(Of String, IXPressEntryAPICallbacks) In connectedClients.Values
            Try

                client.Value.SettingsSaved(settings)

            Catch ex As Exception

            End Try
        Next

        RaiseEvent OnSettingsSaved(settings)

    End Sub

    Public Sub UDFsUpdated(lUDFs As List(Of UDFData)) Implements IXPressEntryAPI.UDFsUpdated, IXPressEntryAPICallbacks.UDFsUpdated

        ' The shared list is replaced before any client or local handler is told, so both are
        ' notified after g_UDF already holds lUDFs.
        SyncLock g_UDFLockObject
            ' The list reference itself is stored. Code still holding the previous reference keeps
            ' seeing the old list.
            g_UDF = lUDFs
        End SyncLock

        For Each client As KeyValuePair(Of String, IXPressEntryAPICallbacks) In connectedClients.Values
            Try

                client.Value.UDFsUpdated(lUDFs)

            Catch ex As Exception

            End Try
        Next

        RaiseEvent OnUDFsUpdated(lUDFs)

    End Sub

#Region "Muster"


    Public Function FinishMuster(iMusterSiteID As Integer, iExistingMusterID As Integer, sMusterName As String, sMusterDescription As String, bExisting As Boolean, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.FinishMuster

        WriteLog("FinishMuster " & iMusterSiteID, LOG_TYPE.INFORMATION, LOG_SOURCE.API)

        ' The argument order differs from this method's parameters: bExisting comes before
        ' iExistingMusterID here.
        FinishMuster(iMusterSiteID, sMusterName, sMusterDescription, bExisting, iExistingMusterID, Nothing, Nothing)

        ' Occupancy listeners are signalled only after the muster has been finished by the call
        ' above.
        ZoneOccupanciesChanged()

        ' The inner call's outcome is not checked, so this returns True and leaves sErr as the
        ' caller passed it.
        Return True

    End Function

    ''' <summary>
    ''' HTTP-finished musters get the occupancy refresh plus a cached versions refresh, which the
    ''' API FinishMuster path does not run.
    ''' </summary>
    Public Sub MusterFinishedByHTTPServer(iMusterID As Integer) Implements IXPressEntryCommonAPI.MusterFinishedByHTTPServer

        ZoneOccupanciesChanged()

        UpdateCachedVersionsResponse()

    End Sub

#End Region

End Class
