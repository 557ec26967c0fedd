' Stands in for the vendor's SMS SDK that 013 cZenbebexSyncClass calls (namespace SMS: SMS_API, its DB, the DBObject
' records, SMSAPIReturnCode, ExceptionArgs). The SMS database is SQL Server's database <db_name> on <db_hostname> (here
' the SqlServerTds stand-in, whose file <db_name>.db3 modMain makes from SMSSeed.sql); DB.SQLConnection is a SqlClient
' connection open on it. SendTransaction announces a card history row to the API's OnTransaction subscribers, as the
' SMS server process does.
Imports System.Data.Common
Imports System.IO
Imports System.Data.SqlClient

Namespace SMS

    Public Enum SMSAPIReturnCode
        LBAPI_SUCCESS = 0
        LBAPI_DB_CONNECT_FAILED = 1
        LBAPI_NOT_CONNECTED = 2
        LBAPI_RECORD_NOT_FOUND = 3
    End Enum

    Public Class ExceptionArgs
        Public ExceptionMessage As String
    End Class

    Public Class DBObject
    End Class

    Public Class Cardholder
        Inherits DBObject
        Public cardholderID As Integer, firstname As String, lastname As String, portraitPath As String
        Public blocked As Boolean, expiration As DateTime, activation As DateTime
    End Class

    Public Class Credential
        Inherits DBObject
        Public badgeID As Integer, encodedID As String, cardholderID As Integer
    End Class

    Public Class Area
        Inherits DBObject
        Public areaID As Integer, caption As String
    End Class

    Public Class Device
        Inherits DBObject
        Public deviceID As Integer, caption As String, parentID As Integer, areaID As Integer
    End Class

    Public Class AreaAccess
        Inherits DBObject
        Public areaAccessID As Integer, cardholderID As Integer, areaID As Integer, timezoneID As Integer, blocked As Boolean
    End Class

    Public Class TransactionCode
        Public caption As String, transactionCodeHi As Integer
    End Class

    Public Class Transaction
        Inherits DBObject
        Public TrnHisID As Integer, TransactionDateTime As DateTime, encodedID As String, cardReadData As Integer, SPMessageType As Integer
        Public cardholder As New Cardholder, area As New Area, device As New Device, transactionCode As New TransactionCode
    End Class

    Public Class DB
        Public commandTimeoutInSeconds As Integer
        Public SQLConnection As SqlConnection

        Private Function Rows(sSQL As String, ParamArray args As Object()) As List(Of DataRow)
            Using cmd = SQLConnection.CreateCommand()
                cmd.CommandText = sSQL
                cmd.CommandTimeout = commandTimeoutInSeconds
                For i = 0 To args.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, args(i))
                Next
                Dim dt As New DataTable
                dt.Load(cmd.ExecuteReader())
                Return dt.Rows.Cast(Of DataRow).ToList()
            End Using
        End Function

        ' Each filter given (not Nothing) narrows the list to the rows whose column holds it.
        Private Function Where(sSQL As String, aCols As String(), aVals As Object()) As List(Of DataRow)
            Dim lst As New List(Of Object)
            For i = 0 To aCols.Length - 1
                If aVals(i) IsNot Nothing Then sSQL &= " AND " & aCols(i) & " = @p" & lst.Count : lst.Add(aVals(i))
            Next
            Return Rows(sSQL, lst.ToArray())
        End Function

        Private Shared Function D(o As Object) As DateTime
            Return If(IsDBNull(o), DateTime.MinValue, If(TypeOf o Is DateTime, CDate(o), DateTime.Parse(CStr(o))))
        End Function

        Public Function GetCardholders(cardholderID As Object, firstName As Object, lastName As Object, blocked As Object, expiration As Object, activation As Object) As List(Of Cardholder)
            Return Where("SELECT * FROM Cardholder WHERE DeleteFlag = 0", {"CardholderID", "FirstName", "LastName", "Blocked", "Expiration", "Activation"}, {cardholderID, firstName, lastName, blocked, expiration, activation}).Select(
                Function(r) New Cardholder With {.cardholderID = r("CardholderID"), .firstname = r("FirstName").ToString(), .lastname = r("LastName").ToString(),
                    .portraitPath = r("Image").ToString(), .blocked = CLng(r("Blocked")) <> 0, .expiration = D(r("Expiration")), .activation = D(r("Activation"))}).ToList()
        End Function

        Public Function GetCredentials(badgeID As Object, cardholderID As Object, encodedID As Object, issueCode As Object) As List(Of Credential)
            Return Where("SELECT b.BadgeID, b.EncodedID, a.CardholderID FROM Badge b LEFT JOIN ActiveBadge a ON a.BadgeID = b.BadgeID WHERE b.DeleteFlag = 0", {"b.BadgeID", "a.CardholderID", "b.EncodedID", "b.IssueCode"}, {badgeID, cardholderID, encodedID, issueCode}).Select(
                Function(r) New Credential With {.badgeID = r("BadgeID"), .encodedID = r("EncodedID").ToString(), .cardholderID = If(IsDBNull(r("CardholderID")), 0, r("CardholderID"))}).ToList()
        End Function

        Public Function GetAreas(areaID As Object, caption As Object, parentID As Object) As List(Of Area)
            Return Where("SELECT * FROM Area WHERE 1 = 1", {"AreaID", "Caption"}, {areaID, caption}).Select(Function(r) New Area With {.areaID = r("AreaID"), .caption = r("Caption").ToString()}).ToList()
        End Function

        Public Function GetDevices(deviceID As Object, caption As Object, parentID As Object, deviceTypeID As Object, areaID As Object, controllerID As Object) As List(Of Device)
            Return Where("SELECT * FROM Device WHERE 1 = 1", {"DeviceID", "Caption", "ParentID", "DeviceTypeID", "AreaID", "ParentID"}, {deviceID, caption, parentID, deviceTypeID, areaID, controllerID}).Select(
                Function(r) New Device With {.deviceID = r("DeviceID"), .caption = r("Caption").ToString(), .parentID = r("ParentID"), .areaID = r("AreaID")}).ToList()
        End Function

        Public Function GetAreaAccesses(cardholderID As Object, areaID As Object, timezoneID As Object) As List(Of AreaAccess)
            Return Where("SELECT * FROM AreaAccess WHERE DeleteFlag = 0", {"CardholderID", "AreaID", "TimezoneID"}, {cardholderID, areaID, timezoneID}).Select(
                Function(r) New AreaAccess With {.areaAccessID = r("AreaAccessID"), .cardholderID = r("CardholderID"), .areaID = r("AreaID"), .timezoneID = r("TimezoneID"), .blocked = CLng(r("Blocked")) <> 0}).ToList()
        End Function

        ' Card history rows from dtStart on, each with its cardholder, area, device and transaction code.
        Public Function GetTransactions(dtStart As Object, dtEnd As Object, cardholderID As Object, deviceID As Object, transactionCodeID As Object) As List(Of Transaction)
            Dim s = "SELECT h.*, c.FirstName, c.LastName, a.Caption AS AreaCaption, d.Caption AS DeviceCaption, t.Caption AS CodeCaption, t.TransactionCodeHi FROM CrdHistory h " &
                "LEFT JOIN Cardholder c ON c.CardholderID = h.CardholderID LEFT JOIN Area a ON a.AreaID = h.AreaID LEFT JOIN Device d ON d.DeviceID = h.DeviceID " &
                "LEFT JOIN TransactionCode t ON t.TransactionCodeID = h.TransactionCodeID WHERE 1 = 1"
            If dtStart IsNot Nothing Then s &= " AND h.TransactionDateTime >= '" & CDate(dtStart).ToString("yyyy-MM-dd HH:mm:ss") & "'"
            If dtEnd IsNot Nothing Then s &= " AND h.TransactionDateTime <= '" & CDate(dtEnd).ToString("yyyy-MM-dd HH:mm:ss") & "'"
            Return Where(s, {"h.CardholderID", "h.DeviceID", "h.TransactionCodeID"}, {cardholderID, deviceID, transactionCodeID}).Select(
                Function(r) New Transaction With {.TrnHisID = r("TrnHisID"), .TransactionDateTime = D(r("TransactionDateTime")), .encodedID = r("EncodedID").ToString(),
                    .cardReadData = r("CardreadData"), .SPMessageType = r("SPMessageType"),
                    .cardholder = New Cardholder With {.cardholderID = r("CardholderID"), .firstname = r("FirstName").ToString(), .lastname = r("LastName").ToString()},
                    .area = New Area With {.areaID = r("AreaID"), .caption = r("AreaCaption").ToString()},
                    .device = New Device With {.deviceID = r("DeviceID"), .caption = r("DeviceCaption").ToString()},
                    .transactionCode = New TransactionCode With {.caption = r("CodeCaption").ToString(), .transactionCodeHi = If(IsDBNull(r("TransactionCodeHi")), 0, r("TransactionCodeHi"))}}).ToList()
        End Function
    End Class

    Public Class SMS_API
        Implements IDisposable

        Public Event OnTransaction(t As Transaction)
        Public Event OnException(args As ExceptionArgs)
        Public ReadOnly DB As New DB
        Private ReadOnly m_sConnString As String

        Public Sub New(sSPHost As String, sDBHost As String, sDBName As String, sLogin As String, sPassword As String, sDataDirectory As String, bUnused As Boolean, sAppName As String)
            m_sConnString = New SqlConnectionStringBuilder With {.DataSource = sDBHost, .InitialCatalog = sDBName, .UserID = If(sLogin, ""), .Password = If(sPassword, "")}.ConnectionString
        End Sub

        Public Shared Function ReturnCodeToString(r As SMSAPIReturnCode) As String
            Return r.ToString()
        End Function

        Public Function Connect() As SMSAPIReturnCode
            DB.SQLConnection = New SqlConnection(m_sConnString)
            Try
                DB.SQLConnection.Open()
            Catch ex As SqlException
                DB.SQLConnection = Nothing
                Return SMSAPIReturnCode.LBAPI_DB_CONNECT_FAILED
            End Try
            Return SMSAPIReturnCode.LBAPI_SUCCESS
        End Function

        Public Sub Disconnect()
            If DB.SQLConnection IsNot Nothing Then DB.SQLConnection.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If DB.SQLConnection IsNot Nothing Then DB.SQLConnection.Dispose()
            DB.SQLConnection = Nothing
        End Sub

        ' Announces the card history row iTrnHisID (written beforehand) to the subscribers; the other values are the row's.
        Public Function SendTransaction(iTrnHisID As Integer, iTransCodeID As Integer, iSystemID As Integer, iAreaID As Integer, iControllerID As Integer, iDeviceID As Integer,
                                        iCardholderID As Integer, iIssueCode As Integer, iCardreadData As Integer, iKeyboardData As Integer, iFloorNumber As Integer, iReserved As Integer,
                                        uEncodedID As UInteger, dtTransDate As DateTime) As SMSAPIReturnCode
            If DB.SQLConnection Is Nothing Then Return SMSAPIReturnCode.LBAPI_NOT_CONNECTED
            Dim t = DB.GetTransactions(Nothing, Nothing, Nothing, Nothing, Nothing).FirstOrDefault(Function(x) x.TrnHisID = iTrnHisID)
            If t Is Nothing Then Return SMSAPIReturnCode.LBAPI_RECORD_NOT_FOUND
            RaiseEvent OnTransaction(t)
            Return SMSAPIReturnCode.LBAPI_SUCCESS
        End Function
    End Class

End Namespace
