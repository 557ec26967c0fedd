' Runs SQL for the service host's record counts and picture lookups, keeps the daily Let's Encrypt
' renewal schedule, and upserts access counts and reader locations. GetCount and GetPictures each
' build one query from the caller's filters and report failures through sErr.
' StartLetsEncryptRenewalTimer schedules CheckAndRenewLetsEncryptCertificate, which renews only
' when the certificate needs it and raises an alert if renewal fails. SaveUserAccessCount and
' SaveReaderGPSLocation each check for an existing row and then update or insert it through the
' caller's connection and transaction, so both steps belong to that transaction.
Imports System.ServiceModel
Imports System.Threading
Imports XPressEntry
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms
Imports System.IO
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Data.SqlClient
Imports System.Net.Security
Imports Ralvaria
Imports Ralvaria.RFID
Imports Ralvaria.Forms
Imports Ralvaria.DatabaseSync
Imports System.Messaging
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Encryption
Imports Ralvaria.Alerts
Imports System.ComponentModel
Imports System.ServiceModel.Web
Imports System.IdentityModel.Selectors
Imports QRCoder
Imports Schedule
Imports System.Data.Common
Imports Ralvaria.Email

Partial Public Class cXPEServiceHost
    Implements XPressEntry.IXPressEntryAPI
    Implements XPressEntry.IXPressEntryAPICallbacks
    Implements XPressEntry.IXPressEntryCommonAPI

    Public Function GetCount(t1 As Type, fieldName As String, sWhere As String, ByRef sErr As String, Optional conn As DbConnection = Nothing) As Integer Implements XPressEntry.IXPressEntryCommonAPI.GetCount
        Dim sParentTable As String = ""
        Dim sDeletedAtWhere As String = ""

        Dim pAttribute As Ralvaria.Models.ParentTable = TryCast(System.Attribute.GetCustomAttribute(t1, GetType(Ralvaria.Models.ParentTable)), Ralvaria.Models.ParentTable)
        If pAttribute Is Nothing Then
            sErr = "No ParentTable Attribute information."
            ' Because the function returns Integer, Nothing comes back as 0, with sErr giving the
            ' reason.
            Return Nothing
        End If

        sParentTable = pAttribute.table_name

        ' An empty field name makes the query COUNT(*), so every row counts.
        If String.IsNullOrEmpty(fieldName) Then
            fieldName = "*"
        End If

        Dim sSQL As String = "SELECT COUNT(" & fieldName & ") FROM " & sParentTable
        If Not String.IsNullOrEmpty(sWhere) Then
            ' For example, "active=1" becomes " WHERE active=1", while "where active=1" keeps its
            ' own keyword and only gains the leading space.
            If Not sWhere.TrimStart().ToLower().StartsWith("where") Then
                sWhere = " WHERE " + sWhere
            End If
            If Not sWhere.StartsWith(" ") Then
                sWhere = " " + sWhere
            End If
            sSQL = sSQL & sWhere
            If Not String.IsNullOrWhiteSpace(sDeletedAtWhere) Then
                sSQL = sSQL & " AND " & sDeletedAtWhere
            End If
        ElseIf Not String.IsNullOrEmpty(sDeletedAtWhere) Then
            sSQL = sSQL & " WHERE " & sDeletedAtWhere
        End If
        ' Query errors are reported through sErr.
        Dim iCount As Integer = ExecuteScalarQuery(sSQL, "", conn, Nothing, sErr)

        Return iCount
    End Function

    Public Function GetPictures(lstUserIds As List(Of Integer), lstPictureIds As List(Of Integer), bPicture As Boolean, bThumbnail As Boolean, bTiny As Boolean, ByRef sErr As String) As List(Of PictureData) Implements IXPressEntryAPI.GetPictures
        ' At least one of the two id lists must hold ids. Otherwise Nothing is returned and sErr
        ' is set.
        If (lstUserIds Is Nothing OrElse lstUserIds.Count = 0) AndAlso (lstPictureIds Is Nothing OrElse lstPictureIds.Count = 0) Then
            WriteLog("Empty GetPictures Query", Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.SYSTEM)
            sErr = "Must Specify UserIDs or PictureIDs"
            Return Nothing
        End If

        WriteLog("GetPictures for " & If(lstUserIds Is Nothing, 0, lstUserIds.Count) & " Users", Logging.LOG_TYPE.VERBOSE, Logging.LOG_SOURCE.SYSTEM)

        'We want to return all of the Pictures for a particular User
        Dim sCols As String = ""
        ' Only the requested image columns are selected. The same three flags are passed to
        ' PictureData, so it reads exactly those columns.
        If bPicture Then
            sCols &= "pictures.picture,"
        End If
        If bThumbnail Then
            sCols &= "pictures.thumbnail,"
        End If
        If bTiny Then
            sCols &= "pictures.tiny,"
        End If
        sCols = sCols.TrimEnd(",")

        Dim lstPictures As List(Of PictureData) = Nothing
        Dim sSQL As String = "SELECT pictures.id, users.id as user_id, pictures.picture_size, pictures.employee_no, " + sCols +
            " FROM PICTURES LEFT JOIN users on (users.picture_id=pictures.id) "
        Dim sPicturesWhere As String = ""
        Dim sUsersWhere As String = ""
        Dim sPicturesIDs As String = ""

        If lstPictureIds IsNot Nothing AndAlso lstPictureIds.Count > 0 Then
            ' The ids are Integers, so the joined text holds only digits and commas.
            For Each id In lstPictureIds
                sPicturesIDs &= id.ToString + ","
            Next
            sPicturesIDs = sPicturesIDs.TrimEnd(",")

            sPicturesWhere = "pictures.id IN (" & sPicturesIDs & ")"
        End If

        If lstUserIds IsNot Nothing AndAlso lstUserIds.Count > 0 Then
            For Each id In lstUserIds
                sUsersWhere &= id.ToString + ","
            Next
            sUsersWhere = sUsersWhere.TrimEnd(",")

            ' Example: picture ids 3 and 7 with user id 12 give "pictures.id IN (3,7) OR
            ' (users.deleted_at IS NULL AND users.id IN (12))".
            If sPicturesWhere <> "" Then
                sPicturesWhere &= " OR "
            End If

            ' The deleted filter applies only to the user match. Because of the LEFT JOIN,
            ' pictures matched by id are returned whatever the state of their user.
            sPicturesWhere &= " (users.deleted_at IS NULL AND users.id IN (" & sUsersWhere & "))"
        End If

        sSQL &= " WHERE " + sPicturesWhere
        Dim rows As DataRowCollection = GetDataRowsBySQL(sSQL, Nothing, Nothing, sErr)
        ' A failed query returns Nothing. A query that matches no rows returns an empty list.
        If rows IsNot Nothing Then
            lstPictures = New List(Of PictureData)

            For Each r As DataRow In rows
                Dim p As New PictureData(r, bPicture, bThumbnail, bTiny)
                If p IsNot Nothing Then
                    lstPictures.Add(p)
                End If
            Next
        End If

        Return lstPictures
    End Function

    Private Sub StartLetsEncryptRenewalTimer(bStarting As Boolean)
        ' The previous schedule is cleared and disposed first, so each call leaves at most one
        ' scheduled job. XPESettingsUpdated relies on this when it calls again after the renewal
        ' period changes.
        If m_LetsEncryptScheduledTimer IsNot Nothing Then
            m_LetsEncryptScheduledTimer.ClearJobs()
            m_LetsEncryptScheduledTimer.Dispose()
            m_LetsEncryptScheduledTimer = Nothing
        End If
        ' A renewal period of 0 or less turns scheduled renewal off and leaves no timer.
        If g_Settings.LetsEncryptCertRenewalPeriod > 0 Then
            Dim etTime As New Schedule.ScheduledTime(Schedule.EventTimeBase.Daily, TimeSpan.FromHours(5)) '5 AM every day
            m_LetsEncryptScheduledTimer = New ScheduleTimer()
            m_LetsEncryptScheduledTimer.AddJob(etTime, New CheckAndRenewLetsEncryptCertificateDelegate(AddressOf CheckAndRenewLetsEncryptCertificate))
            m_LetsEncryptScheduledTimer.Start()

            ' At start-up, one extra check runs about ten seconds later instead of waiting for the
            ' next daily run.
            If bStarting Then
                Dim LogSyncCB As New Threading.TimerCallback(AddressOf RunCheckAndRenewLetsEncryptCertificate)
                ' As a Static local, its initializer runs only on the first call for this
                ' instance, so later start calls create no second timer. The variable also keeps
                ' the timer referenced. An Infinite period means it fires once.
                Static dtimer As New Threading.Timer(LogSyncCB, Nothing, 10000, Threading.Timeout.Infinite)

            End If
        End If
    End Sub

    Public Async Function CheckAndRenewLetsEncryptCertificate() As Task(Of Boolean) Implements IXPressEntryAPI.CheckAndRenewLetsEncryptCertificate
        ' False covers both "no renewal needed" and a failed renewal. Only a failure raises the
        ' alert.
        If Not LetsEncryptCertNeedsRenewal() Then
            Return False
        End If

        Dim bResult As Boolean = Await RenewLetsEncryptCert()
        If bResult = True Then
            WriteLog("Successfully renewed Lets Encrypt Certificate!", Logging.LOG_TYPE.DEBUG, Logging.LOG_SOURCE.SYSTEM)
        Else
            'Let the Admin know, unless g_Settings.AdministratorEmailAddress is null.
            Ralvaria.Alerts.modAlerts.AddNewAlert("Let's Encrypt",
                                       "Error trying to renew Digital Certificate, Lets Encrypt Errored when trying to renew. Please file a bug report.",
                                       "Let's Encrypt error",
                                       modAlerts.ALERT_SOURCE_TYPES.SYSTEM,
                                       False)
        End If

        Return bResult
    End Function

#Region "Interface Callback Methods"

    Public Function SaveUserAccessCount(iUserID As Integer, iPolyTable As Integer, iPolyID As Integer, iCount As Integer, conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean Implements IXPressEntryAPICallbacks.SaveUserAccessCount
        Dim bSuccess As Boolean = False
        Const sTable As String = "user_access_count"

        Dim lstFields As New List(Of String)
        Dim lstValues As New List(Of Object)

        lstFields.Add("user_id")
        lstValues.Add(iUserID)
        lstFields.Add("poly_table")
        lstValues.Add(iPolyTable)
        lstFields.Add("poly_id")
        lstValues.Add(iPolyID)
        lstFields.Add("count")
        lstValues.Add(iCount)
        lstFields.Add("updated_at")
        lstValues.Add(Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert)
        lstFields.Add("last_timestamp")
        lstValues.Add(Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert)

        Dim sWhere As String
        Dim iNewID As Integer
        'Does a Record Already exist?
        Dim bExists As Boolean = DoRecordsExist("SELECT id FROM user_access_count WHERE user_id=" & iUserID & " AND poly_table = " & iPolyTable & " AND poly_id = " & iPolyID, Nothing, conn, trans, sErr)
        If bExists Then
            'Update the count
            sWhere = "WHERE user_id=" & iUserID & " AND poly_table = " & iPolyTable & " AND poly_id = " & iPolyID
            bSuccess = UpdateRecord(lstFields, lstValues, sTable, DatabaseSync.modDatabase.g_sConn, sWhere, iNewID, conn, trans, sErr, False)
        Else
            ' created_at is added only for new rows, so an update keeps the original creation
            ' time. updated_at and last_timestamp are refreshed on both paths.
            lstFields.Add("created_at")
            lstValues.Add(Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert)

            'Add it
            bSuccess = InsertRecord(lstFields, lstValues, sTable, DatabaseSync.modDatabase.g_sConn, iNewID, conn, trans, sErr)
        End If

        ' True only when the chosen update or insert reported success.
        Return bSuccess
    End Function

#End Region


    Public Function SaveReaderGPSLocation(iReaderID As Integer, sLocationLatLng As String, conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean Implements IXPressEntryAPICallbacks.SaveReaderGPSLocation
        Dim bSuccess As Boolean = False
        Const sTable As String = "reader_locations"

        Dim lstFields As New List(Of String)
        Dim lstValues As New List(Of Object)

        lstFields.Add("reader_id")
        lstValues.Add(iReaderID)
        lstFields.Add("location_lat_lng")
        lstValues.Add(sLocationLatLng)
        lstFields.Add("updated_at")
        lstValues.Add(Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert)
        ' created_at is in the field list for both paths, so an update also overwrites it with the
        ' current time.
        lstFields.Add("created_at")
        lstValues.Add(Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert)

        Dim sWhere As String
        Dim iNewID As Integer
        'Does a Record Already exist?
        Dim bExists As Boolean = DoRecordsExist("SELECT id FROM reader_locations WHERE reader_id=" & iReaderID, Nothing, conn, trans, sErr)
        If bExists Then
            'udpate the reader
            sWhere = "WHERE reader_id=" & iReaderID
            bSuccess = UpdateRecord(lstFields, lstValues, sTable, DatabaseSync.modDatabase.g_sConn, sWhere, iNewID, conn, trans, sErr, False)
        Else
            'Add it
            bSuccess = InsertRecord(lstFields, lstValues, sTable, DatabaseSync.modDatabase.g_sConn, iNewID, conn, trans, sErr)
        End If

        Return bSuccess
    End Function

End Class
