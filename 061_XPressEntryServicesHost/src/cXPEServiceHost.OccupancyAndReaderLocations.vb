' Saves user occupancy, stores reader GPS locations, checks whether the TLS certificate needs
' renewal and fans callbacks out to connected clients. SaveUserOccupancyHelper writes a batch in
' one transaction and then passes the same list through UserLastZoneHasChanged to
' RecordsAddedOrUpdatedHandler. Most callback methods loop over connectedClients, catch each
' client's errors so one failing client does not stop the rest, and then raise a local event.
' SaveReaderGPSLocation keeps one location row per reader and overwrites it only with a newer
' timestamp, choosing T-SQL or SQLite text by g_iConnType.
Imports System.ServiceModel.Description
Imports System.ServiceModel
Imports Ralvaria.Models
Imports Ralvaria.DatabaseSync.modDatabase
Imports XPressReports
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports XPressEntry
Imports System.Threading
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.Encryption
Imports Ralvaria.RFID
Imports System.Collections.Concurrent

Partial Public Class cXPEServiceHost
    Implements XPressEntry.IXPressEntryAPI
    Implements XPressEntry.IXPressEntryAPICallbacks
    Implements XPressEntry.IXPressEntryCommonAPI

    Public Sub SaveUserOccupancyHelper(lst As List(Of UserLastZoneData))
        ' A Nothing or empty list returns at once, before any connection is opened and without
        ' notifying anyone.
        If lst Is Nothing OrElse lst.Count = 0 Then Return
        Dim conn As Common.DbConnection = Nothing
        Dim tran As Common.DbTransaction = Nothing
        Try
            conn = NewDBConnection(g_sConn)
            conn.Open()
            ' All rows share one transaction, so an exception on any row rolls the whole batch
            ' back.
            tran = conn.BeginTransaction
            For Each userOccupancy As UserLastZoneData In lst
                SaveUserOccupancy(userOccupancy, conn, tran, "")
            Next
            If tran IsNot Nothing Then
                tran.Commit()
            End If
        Catch ex As Exception
            WriteLog("Error saving user occupancy: " & ex.Message, LOG_TYPE.ERROR)
            If tran IsNot Nothing Then
                tran.Rollback()
            End If
        Finally
            If conn IsNot Nothing Then
                If tran IsNot Nothing Then
                    tran.Dispose()
                    tran = Nothing
                End If
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try
        ' Runs after the Finally block, so the change notification goes out even when the save was
        ' rolled back.
        UserLastZoneHasChanged(lst)
    End Sub
    Public Sub UserLastZoneHasChanged(lst As List(Of UserLastZoneData)) Implements IXPressEntryAPICallbacks.UserLastZoneHasChanged, IXPressEntryAPI.UserLastZoneHasChanged
        ' Copies the list into a List(Of BaseData) so the general records handler can take it.
        RecordsAddedOrUpdatedHandler(New List(Of BaseData)(lst))
    End Sub
    Private Sub AddLELog(sMsg As String, Optional type As Logging.LOG_TYPE = LOG_TYPE.DEBUG)
        LetsEncryptLoggedEvent(sMsg, LOG_TYPE.DEBUG)
    End Sub
    ''' <summary>
    ''' Returns True, meaning renew, when the certificate is missing, when it is self-issued with
    ''' CN=XPressEntryService, when it is older than the renewal period, or when an exception
    ''' occurs. NotBefore stands in for the issue date. For example, with a 60-day period, a
    ''' certificate issued 70 days ago returns True and one issued 30 days ago returns False.
    ''' </summary>
    Private Function LetsEncryptCertNeedsRenewal() As Boolean
        Dim bRet As Boolean = True
        Try
            Dim cert = GetCertificate(g_Settings.SSLCertThumbprint)
            If cert Is Nothing Then
                WriteLog("Certificate Not Found. Please Create XPressEntryService Certificate using the Database Tool.", LOG_TYPE.ERROR)
                Return True
            End If
            If cert.Issuer = "CN=XPressEntryService" Then
                WriteLog(PrintCertInfo(cert) & vbCrLf & "XPressEntry Cert Found. Try using Let's Encrypt.")
                Return True
            End If
            If cert.NotBefore.AddDays(g_Settings.LetsEncryptCertRenewalPeriod) < Now Then
                ' the NotBefore date is a close surrogate for the time the certificate was created
                WriteLog(PrintCertInfo(cert) & vbCrLf & "Certificate IS in need of renewal. Issued: " & cert.NotBefore.ToString("yyyy-MM-dd"))
                Return True
            Else
                WriteLog(PrintCertInfo(cert) & vbCrLf & "Certificate is NOT in need of renewal. Issued: " + cert.NotBefore.ToString("yyyy-MM-dd") + " will renew on " + cert.NotBefore.AddDays(g_Settings.LetsEncryptCertRenewalPeriod).ToString("yyyy-MM-dd"))
                Return False
            End If
        Catch ex As Exception
            WriteLog("Error While Checking LetsEncrypt Cert:" & GetExceptionText(ex), LOG_TYPE.ERROR)
        End Try
        Return bRet
    End Function
    Private Sub ShowUserEventHistoryDialogIfNotVisible(ByVal filterString As String) Implements IXPressEntryAPICallbacks.OnUserHistoryClicked
        ' Every connected client is called in turn. A failure is logged and the loop moves on to
        ' the next client.
        For Each item In connectedClients.Values
            Try
                item.Value.OnUserHistoryClicked(filterString)
            Catch ex As Exception
                WriteLog("Error Showing Event History of User! " + GetExceptionText(ex), LOG_TYPE.ERROR, LOG_SOURCE.DATA_MANAGER)
            End Try
        Next
    End Sub
    Private Sub ShowErrorMessageToClients(smsg As String) Implements IXPressEntryAPICallbacks.OnShowErrorMessage
        Dim callback As IXPressEntryAPICallbacks = Nothing
        Try
            ' Uses only the callback channel of the operation in progress, so the message reaches
            ' the calling client rather than all of connectedClients.
            If OperationContext.Current IsNot Nothing Then
                callback = OperationContext.Current.GetCallbackChannel(Of IXPressEntryAPICallbacks)()
            End If
            callback.OnShowErrorMessage(smsg)
        Catch ex As Exception
            WriteLog("Error during Show Error Message Pop Up! " + GetExceptionText(ex), LOG_TYPE.ERROR, LOG_SOURCE.DATA_MANAGER)
        End Try
    End Sub
    Public Sub AlarmUpdatedCallback(lst As List(Of AlarmActivityData)) Implements IXPressEntryAPICallbacks.AlarmUpdatedCallback
        WriteLog("IXPressEntrySDKCallbacks_AlarmsUpdatedCallback: ")
        ' Per-client failures are ignored, so one failing client does not block the others. The
        ' local AlarmsUpdated event is raised after all clients.
        For Each item In connectedClients.Values
            Try
                item.Value.AlarmUpdatedCallback(lst)
            Catch ex As Exception
            End Try
        Next
        RaiseEvent AlarmsUpdated(lst)
    End Sub
    Public Function SaveReaderGPSLocation(iReaderID As Integer, sLocationLatLng As String, dtTimestamp As DateTime, conn As Common.DbConnection, trans As Common.DbTransaction, ByRef locationOut As ReaderLocationData, ByRef sErr As String) As Boolean Implements XPressEntry.IXPressEntryCommonAPI.SaveReaderGPSLocation
        Dim bRet As Boolean = False
        Dim params As New List(Of Common.DbParameter), sQry As String = ""
        Try
            params.Add(NewDbParameter("location_lat_lng", DbType.String, sLocationLatLng))
            params.Add(NewDbParameter("reader_id", DbType.Int32, iReaderID))
            params.Add(NewDbParameter("timestamp", DbType.DateTime2, dtTimestamp))
            params.Add(NewDbParameter("updated_at", DbType.DateTime2, Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert))
            ' The T-SQL text updates the row only when the stored timestamp is NULL or older. If
            ' nothing was updated, it inserts only when the reader has no row at all. For example,
            ' with 10:05 stored and 10:00 incoming, nothing changes, yet the method still reports
            ' success and returns a locationOut carrying 10:00.
            sQry = vbCrLf + "UPDATE reader_locations SET location_lat_lng=@location_lat_lng, 
    timestamp=@timestamp,
    updated_at=@updated_at 
        WHERE (timestamp IS NULL OR timestamp<@timestamp) AND reader_id=@reader_id;
IF @@ROWCOUNT = 0
BEGIN
  SELECT id from reader_locations where reader_id=@reader_id;
  IF @@ROWCOUNT = 0
  BEGIN
    INSERT INTO reader_locations (reader_id,location_lat_lng,timestamp,updated_at,created_at)
              VALUES (@reader_id,@location_lat_lng,@timestamp,@updated_at,@updated_at)
  END
END
"
            If g_iConnType = DB_TYPES.SQLITE Then
                ' SQLite has no IF/@@ROWCOUNT: the same update, then the insert only where the reader has no row.
                sQry = "UPDATE reader_locations SET location_lat_lng=@location_lat_lng, timestamp=@timestamp, updated_at=@updated_at
        WHERE (timestamp IS NULL OR timestamp<@timestamp) AND reader_id=@reader_id;
INSERT INTO reader_locations (reader_id,location_lat_lng,timestamp,updated_at,created_at)
    SELECT @reader_id,@location_lat_lng,@timestamp,@updated_at,@updated_at WHERE NOT EXISTS (SELECT id FROM reader_locations WHERE reader_id=@reader_id)"
            End If
            ' Any non-negative count counts as success, including zero rows changed. locationOut
            ' always echoes the inputs, not what was stored.
            If ExecuteNonQuery(sQry, params, sErr, conn, trans) >= 0 Then
                bRet = True
                locationOut = New ReaderLocationData
                locationOut.timestamp = dtTimestamp
                locationOut.reader_id = iReaderID
                locationOut.location_lat_lng = sLocationLatLng
            End If
        Catch ex As Exception
            sErr = "Error Saving Reader GPS Location:" & GetExceptionText(ex)
            bRet = False
        End Try
        Return bRet
    End Function
    Public Sub ReaderLocationUpdatedCallback(readerLocationData As ReaderLocationData) Implements IXPressEntryAPICallbacks.ReaderLocationUpdatedCallback
        WriteLog("IXPressEntrySDKCallbacks_ReaderLocationUpdatedCallBack: ")
        For Each item In connectedClients.Values
            Try
                item.Value.ReaderLocationUpdatedCallback(readerLocationData)
            Catch ex As Exception
            End Try
        Next
        ' The local event and the cached-versions refresh happen after every client has been
        ' called.
        RaiseEvent ReaderLocationUpdated(readerLocationData)
        UpdateCachedVersionsResponse()
    End Sub
    Private Sub ActivityQueueReaderLocationsUpdated(lst As List(Of ReaderLocationData))
        Dim locationHash As New Hashtable
        For Each loc As ReaderLocationData In lst
            If locationHash.ContainsKey(loc.reader_id) Then
                If locationHash(loc.reader_id).timestamp < loc.timestamp Then
                    locationHash(loc.reader_id) = loc
                End If
            Else
                locationHash(loc.reader_id) = loc
            End If
        Next
        Dim lstLocations As New List(Of BaseData)
        For Each ID As Integer In locationHash.Keys
            lstLocations.Add(locationHash(ID))
        Next
        ' The callback runs once for each entry in lst, in list order, so a reader with several
        ' entries is reported several times.
        For Each loc As ReaderLocationData In lst
            ReaderLocationUpdatedCallback(loc)
        Next
    End Sub

End Class
