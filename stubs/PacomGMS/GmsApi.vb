' Stands in for the Pacom GMS client API (Pacom.GMS_API, APIs_AppServices, Pacom.Gms.EventReceiving): the calls the
' data manager makes. The GMS server's database is a SQLite file named by the GMS_DATABASE environment variable,
' holding the vendor's tables that the data manager reads (carddetail, CARDINFO, cardcode, cardstatustypes,
' CARDTYPES, CARDACCESSINFO, GLOBALACCESSGROUP, SITE_READER, GLOBALREADERGROUPCFG, GLOBALACCESSGROUPCFG, LOGDATA,
' CASTS) and three of its own for what the API serves: OPERATORS, TIMEZONES (three shifts of day ranges) and PHOTOS.
' The tables are made on first use; a test or an operator fills them with SQL through SqlDataAccess.ExecuteScalar.
' SqlDataAccess runs the given T-SQL there after mapping its dbo. prefix, OFFSET/FETCH paging and the dbo functions.
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Namespace Global.Pacom.GMS_API.Database

    Public Class SqlDataAccess

        Private Const SCHEMA As String = "CREATE TABLE IF NOT EXISTS carddetail (CardNumber INTEGER PRIMARY KEY, LastName, FirstName, MidleName, PersonalID, Street, City, State, Zip, HomePhone, OfficePhone, ModDate INTEGER, ModTime INTEGER);
CREATE TABLE IF NOT EXISTS CARDINFO (CardNumber INTEGER PRIMARY KEY, CardType INTEGER, ValidDateFrom INTEGER, ValidDateTo INTEGER, Status INTEGER);
CREATE TABLE IF NOT EXISTS cardcode (CardNumber INTEGER, CardCode, IssueNo INTEGER, Facility, PrintedNo);
CREATE TABLE IF NOT EXISTS cardstatustypes (Id INTEGER PRIMARY KEY, Name);
CREATE TABLE IF NOT EXISTS CARDTYPES (Id INTEGER PRIMARY KEY, Name);
CREATE TABLE IF NOT EXISTS CARDACCESSINFO (CardNumber INTEGER, GAGNo INTEGER, FAGNo INTEGER);
CREATE TABLE IF NOT EXISTS GLOBALACCESSGROUP (GAGNo INTEGER PRIMARY KEY, Name);
CREATE TABLE IF NOT EXISTS SITE_READER (SiteNo INTEGER, ReaderNo INTEGER, ReaderName);
CREATE TABLE IF NOT EXISTS GLOBALREADERGROUPCFG (GrgNo INTEGER, SiteNo INTEGER, ReaderNo INTEGER, TZoneNo INTEGER);
CREATE TABLE IF NOT EXISTS GLOBALACCESSGROUPCFG (GrgNo INTEGER, GagNo INTEGER);
CREATE TABLE IF NOT EXISTS LOGDATA (SeqNo INTEGER PRIMARY KEY AUTOINCREMENT, fc INTEGER, A1A2 INTEGER, D1 INTEGER, D2 INTEGER, D3 INTEGER, D8 INTEGER, D9 INTEGER, D10 INTEGER, D11 INTEGER, D12_15 INTEGER, YMD INTEGER, HMS INTEGER);
CREATE TABLE IF NOT EXISTS CASTS (MsgNo INTEGER PRIMARY KEY, MsgText);
CREATE TABLE IF NOT EXISTS OPERATORS (Name, Password, WorkstationId INTEGER);
CREATE TABLE IF NOT EXISTS TIMEZONES (TZoneNo INTEGER, Name, ShiftNo INTEGER, Monday, Tuesday, Wednesday, Thursday, Friday, Saturday, Sunday);
CREATE TABLE IF NOT EXISTS PHOTOS (CardNumber INTEGER, Image BLOB, Modified);"

        Public Shared Function OpenConnection() As SqliteConnection
            SQLitePCL.Batteries_V2.Init()
            Dim conn As New SqliteConnection("Data Source=" & Environment.GetEnvironmentVariable("GMS_DATABASE"))
            conn.Open()
            Using cmd = conn.CreateCommand()
                cmd.CommandText = SCHEMA
                cmd.ExecuteNonQuery()
            End Using
            ' Card numbers are numbers, formatted as facility/number (facility 0); GMS dates as yyyyMMdd and times as HHmmss numbers.
            conn.CreateFunction("fn_FormatCardnumber", Function(n As Object) If(n Is Nothing, Nothing, "0/" & CStr(n)))
            conn.CreateFunction("fn_GetGmsDateTime", Function(d As Object, t As Object) GmsDateTime(d, t))
            ' d10 and d11 are ignored. With d12 = 1, d2 = 2 and d3 = 3 the card number is 65536 +
            ' 512 + 3 = 66051.
            conn.CreateFunction("fn_GetCardnumberFromGmsMsg", Function(d2 As Long, d3 As Long, d10 As Long, d11 As Long, d12 As Long) _
                (d12 << 16) Or (d2 << 8) Or d3)
            Return conn
        End Function

        Private Shared Function GmsDateTime(d As Object, t As Object) As String
            If d Is Nothing OrElse CLng(d) = 0 Then Return Nothing
            Dim dt = DateTime.ParseExact(CStr(d), "yyyyMMdd", Nothing).AddSeconds(
                (CLng(t) \ 10000) * 3600 + (CLng(t) \ 100 Mod 100) * 60 + CLng(t) Mod 100)
            Return dt.ToString("yyyy-MM-dd HH:mm:ss")
        End Function

        Private Shared Function ToSQLite(sSQL As String) As String
            sSQL = Regex.Replace(sSQL, "\bdbo\.", "", RegexOptions.IgnoreCase)
            ' "OFFSET 20 ROWS FETCH NEXT 10 ROWS ONLY" becomes "LIMIT 10 OFFSET 20". Other T-SQL
            ' passes through unchanged.
            Return Regex.Replace(sSQL, "OFFSET\s+(\d+)\s+ROWS\s+FETCH\s+NEXT\s+(\d+)\s+ROWS\s+ONLY", "LIMIT $2 OFFSET $1", RegexOptions.IgnoreCase)
        End Function

        Public Shared Function ExecuteDataset(cmdType As CommandType, sSQL As String) As DataSet
            Using conn = OpenConnection(), cmd = conn.CreateCommand()
                ' cmdType is ignored here and in ExecuteScalar, and the text is always run as SQL.
                cmd.CommandText = ToSQLite(sSQL)
                Dim ds As New DataSet()
                Dim dt As New DataTable()
                Using rdr = cmd.ExecuteReader()
                    For i = 0 To rdr.FieldCount - 1
                        dt.Columns.Add(rdr.GetName(i), GetType(Object))
                    Next
                    While rdr.Read()
                        Dim vals(rdr.FieldCount - 1) As Object
                        rdr.GetValues(vals)
                        ' GMS date columns are datetime values, as SQL Server hands them out.
                        For i = 0 To vals.Length - 1
                            If TypeOf vals(i) Is String AndAlso Regex.IsMatch(CStr(vals(i)), "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d$") Then vals(i) = DateTime.Parse(CStr(vals(i)))
                        Next
                        dt.Rows.Add(vals)
                    End While
                End Using
                ds.Tables.Add(dt)
                Return ds
            End Using
        End Function

        Public Shared Function ExecuteScalar(cmdType As CommandType, sSQL As String) As Object
            Using conn = OpenConnection(), cmd = conn.CreateCommand()
                cmd.CommandText = ToSQLite(sSQL)
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Friend Shared Function Query(sSQL As String, ParamArray args As Object()) As DataTable
            Using conn = OpenConnection(), cmd = conn.CreateCommand()
                cmd.CommandText = sSQL
                For i = 0 To args.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, args(i))
                Next
                Dim dt As New DataTable()
                Using rdr = cmd.ExecuteReader()
                    dt.Load(rdr)
                End Using
                Return dt
            End Using
        End Function
    End Class

End Namespace

Namespace Global.Pacom.GMS_API.Operators

    Public Enum tLoginResult
        Succeeded
        Failed
    End Enum

    Public Class GMSOperator
        Private ReadOnly m_sName As String
        Private ReadOnly m_sPassword As String

        Public Sub New(sName As String, sPassword As String)
            m_sName = sName
            m_sPassword = sPassword
        End Sub

        ' An operator logs in at a workstation that the OPERATORS table allows him.
        Public Function Login(wsid As Byte) As tLoginResult
            Dim dt = Database.SqlDataAccess.Query("SELECT 1 FROM OPERATORS WHERE Name = @p0 AND Password = @p1 AND WorkstationId = @p2", m_sName, m_sPassword, CInt(wsid))
            Return If(dt.Rows.Count > 0, tLoginResult.Succeeded, tLoginResult.Failed)
        End Function
    End Class

End Namespace

Namespace Global.Pacom.GMS_API.AccessControl

    Public Class CardUniqueID
        Public ReadOnly FormattedNumber As String
        Public Sub New(sFormatted As String)
            FormattedNumber = sFormatted
        End Sub
    End Class

    Public Class AccessCard
        Public Class CardInfo
            Public CardID As String
        End Class

        Public Function GetCardInfo(id As CardUniqueID) As CardInfo
            ' Only facility 0 can match, since a stored number is compared in its "0/" form.
            Dim dt = Database.SqlDataAccess.Query("SELECT CardNumber FROM CARDINFO WHERE '0/' || CardNumber = @p0", id.FormattedNumber)
            Return If(dt.Rows.Count = 0, Nothing, New CardInfo With {.CardID = dt.Rows(0).Item(0).ToString()})
        End Function
    End Class

    Public Class Cardholder
        Public Class CardholderID
            Public ReadOnly ID As String
            Public Sub New(sID As String)
                ID = sID
            End Sub
        End Class
    End Class

    Public Class Passport
        Public ID As Integer
        Public Name As String
    End Class

    ' A shift holds, for each day, the time range "HH:mm-HH:mm" it allows (empty: none).
    Public Class Shift
        Public Monday, Tuesday, Wednesday, Thursday, Friday, Saturday, Sunday As String
    End Class

    Public Class Timezone
        Public Name As String
        Public Shift1, Shift2, Shift3 As Shift
    End Class

End Namespace

Namespace Global.Pacom.GMS_API.AccessControl.CardAccess

    Public Class TimeZones
        Public Shared Function GetListOfAllTimeZones() As ArrayList
            Dim lst As New ArrayList
            For Each dr As DataRow In Database.SqlDataAccess.Query("SELECT DISTINCT TZoneNo, Name FROM TIMEZONES ORDER BY TZoneNo").Rows
                lst.Add(New Passport With {.ID = CInt(dr("TZoneNo")), .Name = CStr(dr("Name"))})
            Next
            Return lst
        End Function

        Public Shared Function GetTimezoneById(iID As Integer) As Timezone
            Dim dt = Database.SqlDataAccess.Query("SELECT * FROM TIMEZONES WHERE TZoneNo = @p0 ORDER BY ShiftNo", iID)
            If dt.Rows.Count = 0 Then Return Nothing
            ' A shift with no row keeps Nothing for every day. A ShiftNo outside 1 to 3 throws
            ' IndexOutOfRangeException.
            Dim shifts = Enumerable.Range(1, 3).Select(Function(n) New Shift()).ToArray()
            For Each dr As DataRow In dt.Rows
                Dim s = shifts(CInt(dr("ShiftNo")) - 1)
                s.Monday = dr("Monday").ToString() : s.Tuesday = dr("Tuesday").ToString() : s.Wednesday = dr("Wednesday").ToString()
                s.Thursday = dr("Thursday").ToString() : s.Friday = dr("Friday").ToString() : s.Saturday = dr("Saturday").ToString()
                s.Sunday = dr("Sunday").ToString()
            Next
            Return New Timezone With {.Name = CStr(dt.Rows(0)("Name")), .Shift1 = shifts(0), .Shift2 = shifts(1), .Shift3 = shifts(2)}
        End Function
    End Class

End Namespace

Namespace Global.Pacom.GMS_API.APIClient

    Public Class APIClientContext
        Public ReadOnly AccessCards As New AccessControl.AccessCard()
        ''' <summary>
        ''' The operator and the application name are ignored.
        ''' </summary>
        Public Sub New(op As Operators.GMSOperator, sAppName As String)
        End Sub
    End Class

End Namespace

Namespace Global.Pacom.GMS_API.Files

    Public Class GmsCardholderPhotoFile
        Private ReadOnly m_id As AccessControl.Cardholder.CardholderID

        Public Sub New(id As AccessControl.Cardholder.CardholderID)
            m_id = id
        End Sub

        ' 0 when the cardholder has a photo changed after dtSince; its bytes and time are handed back.
        Public Function RetrieveFileBytes(dtSince As DateTime, ByRef dtModified As DateTime, ByRef bytes As Byte()) As Integer
            ' The first row newer than dtSince wins. On 1, dtModified and bytes keep their
            ' incoming values.
            For Each dr As DataRow In Database.SqlDataAccess.Query("SELECT Image, Modified FROM PHOTOS WHERE CardNumber = @p0", m_id.ID).Rows
                If CDate(dr("Modified")) > dtSince Then
                    bytes = DirectCast(dr("Image"), Byte())
                    dtModified = CDate(dr("Modified"))
                    Return 0
                End If
            Next
            Return 1
        End Function
    End Class

End Namespace
