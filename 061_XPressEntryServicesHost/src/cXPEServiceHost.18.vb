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
        If lst Is Nothing OrElse lst.Count = 0 Then Return
        Dim conn As Common.DbConnection = Nothing
        Dim tran As Common.DbTransaction = Nothing
        Try
            conn = NewDBConnection(g_sConn)
            conn.Open()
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
        UserLastZoneHasChanged(lst)
    End Sub
    Public Sub UserLastZoneHasChanged(lst As List(Of UserLastZoneData)) Implements IXPressEntryAPICallbacks.UserLastZoneHasChanged
        RecordsAddedOrUpdatedHandler(New List(Of BaseData)(lst))
    End Sub
    Public Function GetCount(t1 As Type, fieldName As String, sWhere As String, ByRef sErr As String, Optional conn As Common.DbConnection = Nothing) As Integer Implements IXPressEntryCommonAPI.GetCount
        Dim TableName As String = ""
        Dim filters As String = ""
        Dim parentTableAttr As ParentTable
        parentTableAttr = System.Attribute.GetCustomAttribute(t1, GetType(ParentTable))
        If parentTableAttr Is Nothing Then
            sErr = "No ParentTable Attribute information."
            Return 0
        Else
            TableName = parentTableAttr.table_name
            If String.IsNullOrEmpty(fieldName) Then fieldName = "*"
            Dim sEventQuery As String = "SELECT COUNT(" & fieldName & ") FROM " & TableName

            If Not String.IsNullOrEmpty(sWhere) Then
                If sWhere.TrimStart.ToLower.StartsWith("where") = False Then
                    sWhere = " WHERE " & sWhere
                End If
                If sWhere.StartsWith(" ") = False Then
                    sWhere = " " & sWhere
                End If
                sEventQuery &= sWhere
                If Not String.IsNullOrWhiteSpace(filters) Then
                    sEventQuery &= " AND " & filters
                End If
            ElseIf (Not String.IsNullOrEmpty(filters)) Then
                sEventQuery &= " WHERE " & filters
            End If

            Return ExecuteScalarQuery(sEventQuery, "", conn, Nothing, sErr)
        End If
    End Function

    Public Function GetPictures(lstUserIds As List(Of Integer), lstPictureIds As List(Of Integer), bPicture As Boolean, bThumbnail As Boolean, bTiny As Boolean, ByRef sErr As String) As List(Of PictureData) Implements IXPressEntryCommonAPI.GetPictures
        If (lstUserIds Is Nothing OrElse lstUserIds.Count = 0) AndAlso
            (lstPictureIds Is Nothing OrElse lstPictureIds.Count = 0) Then
            WriteLog("Empty GetPictures Query", LOG_TYPE.ERROR)
            sErr = "Must Specify UserIDs or PictureIDs"
            Return Nothing
        End If
        WriteLog("GetPictures for " & If(lstUserIds Is Nothing, 0, lstUserIds.Count) & " Users")
        Dim sColumns As String = ""
        If bPicture Then sColumns &= "pictures.picture,"
        If bThumbnail Then sColumns &= "pictures.thumbnail,"
        If bTiny Then sColumns &= "pictures.tiny,"
        sColumns = sColumns.TrimEnd(",")
        Dim lstPictures As List(Of PictureData) = Nothing
        Dim sBaseQuery As String = "SELECT pictures.id, users.id as user_id, pictures.picture_size, pictures.employee_no, " & sColumns & " FROM PICTURES " _
            & "LEFT JOIN users on (users.picture_id=pictures.id) "
        Dim sWhere As String = ""
        Dim sWhereUsers As String = ""
        Dim sWherePictures As String = ""
        If Not lstPictureIds Is Nothing AndAlso lstPictureIds.Count > 0 Then
            For Each id In lstPictureIds
                sWherePictures &= id.ToString & ","
            Next
            sWherePictures = sWherePictures.TrimEnd(",")
            sWhere = "pictures.id IN (" & sWherePictures & ")"
        End If
        If Not lstUserIds Is Nothing AndAlso lstUserIds.Count > 0 Then
            For Each id In lstUserIds
                sWhereUsers &= id.ToString & ","
            Next
            sWhereUsers = sWhereUsers.TrimEnd(",")
            If sWhere <> "" Then
                sWhere &= " OR "
            End If
            sWhere &= " (users.deleted_at IS NULL AND users.id IN (" & sWhereUsers & "))"
        End If
        sBaseQuery &= " WHERE " & sWhere
        Dim datapics As Data.DataRowCollection = GetDataRowsBySQL(sBaseQuery, , , sErr)
        If Not datapics Is Nothing Then
            lstPictures = New List(Of PictureData)
            For Each dr As DataRow In datapics
                Dim picture As PictureData = New PictureData(dr, bPicture, bThumbnail, bTiny)
                If Not picture Is Nothing Then
                    lstPictures.Add(picture)
                End If
            Next
        End If
        Return lstPictures
    End Function
    Private Sub AddLELog(sMsg As String, Optional type As Logging.LOG_TYPE = LOG_TYPE.DEBUG)
        LetsEncryptLoggedEvent.Invoke(sMsg, LOG_TYPE.DEBUG)
    End Sub
    Private Sub StartLetsEncryptRenewalTimer(bStarting As Boolean)
        If m_LetsEncryptScheduledTimer IsNot Nothing Then
            m_LetsEncryptScheduledTimer.ClearJobs()
            m_LetsEncryptScheduledTimer.Dispose()
            m_LetsEncryptScheduledTimer = Nothing
        End If
        If g_Settings.LetsEncryptCertRenewalPeriod > 0 Then
            Dim sched As New Schedule.ScheduledTime(Schedule.EventTimeBase.Daily, TimeSpan.FromHours(5))
            m_LetsEncryptScheduledTimer = New Schedule.ScheduleTimer
            m_LetsEncryptScheduledTimer.AddJob(sched, New CheckAndRenewLetsEncryptCertificateDelegate(AddressOf CheckAndRenewLetsEncryptCertificate))
            m_LetsEncryptScheduledTimer.Start()
            If bStarting Then
                Static tmr As New Threading.Timer(Sub() RunCheckAndRenewLetsEncryptCertificate(), Nothing, 10000, -1)
            End If
        End If
    End Sub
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
            params.Add(NewDbParameter("updated_at", DbType.DateTime2, Ralvaria.Utilities.cDb.UtcNowForDBInsert))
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
        RaiseEvent ReaderLocationUpdated(readerLocationData)
        UpdateCachedVersionsResponse()
    End Sub
    Private Sub ActivityQueueReaderLocationsUpdated(lst As List(Of ReaderLocationData))
        Dim locationHash As New Hashtable
        For Each loc In lst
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
        For Each loc In lst
            ReaderLocationUpdatedCallback(loc)
        Next
    End Sub

    Public Function SaveUserAccessCount(iUserID As Integer, iPolyTable As Integer, iPolyID As Integer, iCount As Integer, conn As Common.DbConnection, trans As Common.DbTransaction, ByRef sErr As String) As Boolean Implements IXPressEntryCommonAPI.SaveUserAccessCount
        Dim bRet As Boolean = False
        Dim lstFields As New List(Of String), lstVals As New List(Of Object)
        lstFields.Add("user_id") : lstVals.Add(iUserID)
        lstFields.Add("poly_table") : lstVals.Add(iPolyTable)
        lstFields.Add("poly_id") : lstVals.Add(iPolyID)
        lstFields.Add("count") : lstVals.Add(iCount)
        lstFields.Add("updated_at") : lstVals.Add(cDb.UtcNowForDBInsert())
        lstFields.Add("last_timestamp") : lstVals.Add(cDb.UtcNowForDBInsert())
        Dim sSQL = "SELECT id FROM user_access_count WHERE " &
        "user_id=" & iUserID & " AND poly_table = " & iPolyTable & " AND poly_id = " & iPolyID
        If DoRecordsExist(sSQL, Nothing, conn, trans, sErr) Then

            bRet = UpdateRecord(lstFields, lstVals, "user_access_count", g_sConn, "WHERE user_id=" & iUserID & " AND poly_table = " & iPolyTable & " AND poly_id = " & iPolyID, 0, conn, trans, sErr, False)
        Else
            lstFields.Add("created_at") : lstVals.Add(cDb.UtcNowForDBInsert())
            Dim recordID As Integer = -1
            bRet = InsertRecord(lstFields, lstVals, "user_access_count", g_sConn, 0, conn, trans, sErr, False, recordID)
        End If
        Return bRet
    End Function
End Class
