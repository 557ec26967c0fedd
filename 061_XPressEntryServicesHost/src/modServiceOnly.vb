Imports System.Net.Sockets
Imports System.ServiceModel
Imports System.ServiceProcess
Imports Ralvaria.DatabaseSync
Imports Ralvaria.DeviceBase
Imports Ralvaria.Models.Brokers
Imports Ralvaria.Models.Config
Imports Ralvaria.Models.Alerts

Imports Ralvaria.UHFRFID

Imports XPressEntry
Imports Ralvaria.Utilities
Imports Ralvaria.Forms
Imports Schedule

''' <summary>
''' Helper Functions for Services Host
''' </summary>
Public Module modServiceOnly

    ''' <summary>
    ''' Stays Nothing until a service instance is assigned, and WriteLogService depends on it.
    ''' </summary>
    Public oXPEService As cXPEServiceHost = Nothing

    Public g_ExternalDataManager As cExternalDataManager = Nothing
   
    ''' <summary>
    ''' The "Import:" prefix and the DB sync source mark scheduled-import failures in the database
    ''' log.
    ''' </summary>
    Sub ScheduleTimerError(sender As Object, e As ExceptionEventArgs)
        Call AddToAppSpecificDatabaseLog("Import: " & GetExceptionText(e.Error, 25), Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.SERVICE)
    End Sub

    ''' <summary>
    ''' utility function to write to the service's log
    ''' </summary>
    Public Sub WriteLogService(ByVal sMsg As String, ByVal iType As Logging.LOG_TYPE, ByVal iSource As Logging.LOG_SOURCE)
        ' Messages sent before the service instance exists are dropped without any error.
        If oXPEService IsNot Nothing Then
            oXPEService.WriteLog(sMsg, iType, iSource)
        End If
    End Sub

    ''' <summary>
    ''' Gets the localized text for a resource using Ralvaria library
    ''' </summary>
    ''' <remarks>This looks a little funny, but better isolates the calls so that only frmRTLBase has to be included since it was breaking the designers in other forms and this cXPEServiceHost partial class is included in a lot of places.</remarks>
    Public Function GetLocalizedResource(ByVal sInput As String) As String
        Return frmRTLBase.GetLocalizedResource(sInput)
    End Function
    Public Function SettingsToString() As String
        Return vbCrLf & "Connection String:" & g_sConn & vbCrLf &
            "Connection Type:" & g_iConnType & vbCrLf
    End Function

    ''' <summary>
    ''' Attempt to read global settings once to display in GUI logs.  Will catch and return any exception.
    ''' </summary>
    ''' <param name="sErr">Error result</param>
    ''' <returns>If successful</returns>
    Public Function TrySettingsOnce(ByRef sErr As String) As Boolean
        Try
            SyncLock g_sConn
                XPressEntryServicesHost.SetXPEGlobalSettings(XPressEntryServicesHost.ReadGlobalSettingsToHT)
            End SyncLock
            ' An empty connection string counts as failure even when reading the settings raised
            ' no exception.
            If g_sConn = "" Then
                sErr = "Connection String is Empty"
                Return False
            End If

            ' g_Settings is only replaced after a non-empty connection string, so a failed attempt
            ' leaves the previous value.
            g_Settings = New cProgramSettings(New cDb(g_sConn, cDb.GetDbConnNameType(g_iConnType)))
            Return True
        Catch exErr As Exception
            ' Only the message is kept, and the exception is not rethrown.
            sErr = exErr.Message
            Return False
        End Try
    End Function

End Module
