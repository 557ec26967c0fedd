' Stands in for the Paxton Net2 OEM client SDK (Paxton.Net2.OemClientLibrary) that 048 PaxtonDataManager calls:
' OemClient with the operator login, QueryDb on the sdk views, the user/timezone/access-level/event views, the user
' import batch, AddEventRecord and ACU monitoring. The Net2 server is a SQLite file that the client's address names
' (tables as in PaxtonSeed.sql); "[Net2].[sdk]." view names are its tables. A missing file is a server that is down.
Imports System.Drawing
Imports System.IO
Imports System.Threading
Imports Microsoft.Data.Sqlite

Namespace Paxton.Net2.OemClientLibrary.EventViewEnums
    Public Enum Net2EventTypes
        AccessGranted = 20
        AccessDenied = 23
    End Enum
    Public Enum Net2EventSubTypes
        None = 0
        DeniedByXPressEntry = 22
    End Enum
End Namespace

Namespace Paxton.Net2.OemClientLibrary
    Public Interface IOperators
        Function UsersDictionary() As Dictionary(Of Integer, String)
    End Interface
    Public Interface IUserView
        ReadOnly Property UserId As Integer
        ReadOnly Property AccessLevelId As Integer
        ReadOnly Property DepartmentId As Integer
        ReadOnly Property AntiPassbackUser As Boolean
        ReadOnly Property AlarmUser As Boolean
        ReadOnly Property FirstName As String
        ReadOnly Property MiddleName As String
        ReadOnly Property Surname As String
        ReadOnly Property Telephone As String
        ReadOnly Property Extension As String
        ReadOnly Property Fax As String
        ReadOnly Property PIN As String
        ReadOnly Property ActivationDate As Date
        ReadOnly Property ExpiryDate As Date
        ReadOnly Property Active As Boolean
        ReadOnly Property LastUpdated As Date
        ReadOnly Property UserImage As Image
    End Interface
    Public Interface IUsers
        Function UsersList() As Dictionary(Of Integer, IUserView)
    End Interface
    Public Interface IIndividualReaderAreas
        ReadOnly Property UserId As Integer
    End Interface
    Public Interface ITimeslot
        ReadOnly Property SlotId As Integer
        ReadOnly Property TimezoneId As Integer
        ReadOnly Property DayNo As Integer
        ReadOnly Property StartTime As Date
        ReadOnly Property EndTime As Date
    End Interface
    Public Interface ITimezones
        Function TimezonesDictionary() As Dictionary(Of Integer, String)
        Function TimeslotsDictionary() As Dictionary(Of Integer, ITimeslot)
    End Interface
    Public Interface IAccessLevelDetailView
        ReadOnly Property AccessLevelId As Integer
        ReadOnly Property AreaId As Integer
        ReadOnly Property TimezoneId As Integer
    End Interface
    Public Interface IAccessLevelDetails
        Function AccessLeveldetailsList() As List(Of IAccessLevelDetailView)
    End Interface
    Public Interface IEventView
        ReadOnly Property EventId As Integer
        ReadOnly Property UserId As Integer
        ReadOnly Property EventTypeEnumerated As Integer
        ReadOnly Property EventType As EventViewEnums.Net2EventTypes
        ReadOnly Property Address As Integer
        ReadOnly Property SubAddress As Short
        ReadOnly Property DeviceName As String
        ReadOnly Property CardNumber As Integer
        ReadOnly Property Username As String
        ReadOnly Property EventDateTime As Date
        ReadOnly Property Details As String
        ReadOnly Property EventDescription As String
        ReadOnly Property AcuStatus As Integer
    End Interface
    Public Interface IEvents
        Function EventsList() As Dictionary(Of Integer, IEventView)
    End Interface

    Public Class Net2OemDisconnectedEventArgs
        Inherits EventArgs
    End Class
    Public Class Net2OemReconnectedEventArgs
        Inherits EventArgs
    End Class

    ' One row of a store table seen through the view interfaces.
    Friend Class cRowView
        Implements IUserView, IIndividualReaderAreas, ITimeslot, IAccessLevelDetailView, IEventView
        Private ReadOnly m_dr As DataRow
        Sub New(dr As DataRow)
            m_dr = dr
        End Sub
        Private Function I(s As String) As Integer
            Return If(IsDBNull(m_dr(s)), 0, CInt(m_dr(s)))
        End Function
        Private Function S(s1 As String) As String
            Return If(IsDBNull(m_dr(s1)), "", CStr(m_dr(s1)))
        End Function
        Private Function D(s As String) As Date
            Return If(IsDBNull(m_dr(s)), Date.MinValue, CDate(m_dr(s)))
        End Function
        Public ReadOnly Property UserId As Integer Implements IUserView.UserId, IIndividualReaderAreas.UserId, IEventView.UserId
            Get
                Return I("UserID")
            End Get
        End Property
        Public ReadOnly Property AccessLevelId As Integer Implements IUserView.AccessLevelId, IAccessLevelDetailView.AccessLevelId
            Get
                Return I("AccessLevelID")
            End Get
        End Property
        Public ReadOnly Property DepartmentId As Integer Implements IUserView.DepartmentId
            Get
                Return I("DepartmentID")
            End Get
        End Property
        Public ReadOnly Property AntiPassbackUser As Boolean Implements IUserView.AntiPassbackUser
            Get
                Return I("AntiPassbackUser") <> 0
            End Get
        End Property
        Public ReadOnly Property AlarmUser As Boolean Implements IUserView.AlarmUser
            Get
                Return I("AlarmUser") <> 0
            End Get
        End Property
        Public ReadOnly Property FirstName As String Implements IUserView.FirstName
            Get
                Return S("FirstName")
            End Get
        End Property
        Public ReadOnly Property MiddleName As String Implements IUserView.MiddleName
            Get
                Return S("MiddleName")
            End Get
        End Property
        Public ReadOnly Property Surname As String Implements IUserView.Surname
            Get
                Return S("Surname")
            End Get
        End Property
        Public ReadOnly Property Telephone As String Implements IUserView.Telephone
            Get
                Return S("Telephone")
            End Get
        End Property
        Public ReadOnly Property Extension As String Implements IUserView.Extension
            Get
                Return S("Extension")
            End Get
        End Property
        Public ReadOnly Property Fax As String Implements IUserView.Fax
            Get
                Return S("Fax")
            End Get
        End Property
        Public ReadOnly Property PIN As String Implements IUserView.PIN
            Get
                Return S("PIN")
            End Get
        End Property
        Public ReadOnly Property ActivationDate As Date Implements IUserView.ActivationDate
            Get
                Return D("ActivationDate")
            End Get
        End Property
        Public ReadOnly Property ExpiryDate As Date Implements IUserView.ExpiryDate
            Get
                Return D("ExpiryDate")
            End Get
        End Property
        Public ReadOnly Property Active As Boolean Implements IUserView.Active
            Get
                Return I("Active") <> 0
            End Get
        End Property
        Public ReadOnly Property LastUpdated As Date Implements IUserView.LastUpdated
            Get
                Return D("LastUpdated")
            End Get
        End Property
        Public ReadOnly Property UserImage As Image Implements IUserView.UserImage
            Get
                If IsDBNull(m_dr("Picture")) Then Return Nothing
                Return Image.FromStream(New MemoryStream(CType(m_dr("Picture"), Byte())))
            End Get
        End Property
        Public ReadOnly Property SlotId As Integer Implements ITimeslot.SlotId
            Get
                Return I("SlotID")
            End Get
        End Property
        Public ReadOnly Property TimezoneId As Integer Implements ITimeslot.TimezoneId, IAccessLevelDetailView.TimezoneId
            Get
                Return I("TimezoneID")
            End Get
        End Property
        Public ReadOnly Property DayNo As Integer Implements ITimeslot.DayNo
            Get
                Return I("DayNo")
            End Get
        End Property
        Public ReadOnly Property StartTime As Date Implements ITimeslot.StartTime
            Get
                Return D("StartTime")
            End Get
        End Property
        Public ReadOnly Property EndTime As Date Implements ITimeslot.EndTime
            Get
                Return D("EndTime")
            End Get
        End Property
        Public ReadOnly Property AreaId As Integer Implements IAccessLevelDetailView.AreaId
            Get
                Return I("AreaID")
            End Get
        End Property
        Public ReadOnly Property EventId As Integer Implements IEventView.EventId
            Get
                Return I("EventID")
            End Get
        End Property
        Public ReadOnly Property EventTypeEnumerated As Integer Implements IEventView.EventTypeEnumerated
            Get
                Return I("EventTypeID")
            End Get
        End Property
        Public ReadOnly Property EventType As EventViewEnums.Net2EventTypes Implements IEventView.EventType
            Get
                Return CType(I("EventTypeID"), EventViewEnums.Net2EventTypes)
            End Get
        End Property
        Public ReadOnly Property Address As Integer Implements IEventView.Address
            Get
                Return I("SerialNumber")
            End Get
        End Property
        Public ReadOnly Property SubAddress As Short Implements IEventView.SubAddress
            Get
                Return CShort(I("SubAddress"))
            End Get
        End Property
        Public ReadOnly Property DeviceName As String Implements IEventView.DeviceName
            Get
                Return S("PeripheralName")
            End Get
        End Property
        Public ReadOnly Property CardNumber As Integer Implements IEventView.CardNumber
            Get
                Return I("CardNumber")
            End Get
        End Property
        Public ReadOnly Property Username As String Implements IEventView.Username
            Get
                Return (S("FirstName") & " " & S("Surname")).Trim()
            End Get
        End Property
        Public ReadOnly Property EventDateTime As Date Implements IEventView.EventDateTime
            Get
                Return D("EventTime")
            End Get
        End Property
        Public ReadOnly Property Details As String Implements IEventView.Details
            Get
                Return S("EventDetails")
            End Get
        End Property
        Public ReadOnly Property EventDescription As String Implements IEventView.EventDescription
            Get
                Return EventType.ToString()
            End Get
        End Property
        Public ReadOnly Property AcuStatus As Integer Implements IEventView.AcuStatus
            Get
                Return I("AcuStatus")
            End Get
        End Property
    End Class

    ' The views' lists, built from query results.
    Friend Class cViews
        Implements IOperators, IUsers, ITimezones, IAccessLevelDetails, IEvents
        Friend dicNames As New Dictionary(Of Integer, String)
        Friend dicRows As New Dictionary(Of Integer, cRowView)
        Friend lstRows As New List(Of IAccessLevelDetailView)
        Public Function UsersDictionary() As Dictionary(Of Integer, String) Implements IOperators.UsersDictionary
            Return dicNames
        End Function
        Public Function TimezonesDictionary() As Dictionary(Of Integer, String) Implements ITimezones.TimezonesDictionary
            Return dicNames
        End Function
        Public Function UsersList() As Dictionary(Of Integer, IUserView) Implements IUsers.UsersList
            Return dicRows.ToDictionary(Function(kv) kv.Key, Function(kv) CType(kv.Value, IUserView))
        End Function
        Public Function TimeslotsDictionary() As Dictionary(Of Integer, ITimeslot) Implements ITimezones.TimeslotsDictionary
            Return dicRows.ToDictionary(Function(kv) kv.Key, Function(kv) CType(kv.Value, ITimeslot))
        End Function
        Public Function EventsList() As Dictionary(Of Integer, IEventView) Implements IEvents.EventsList
            Return dicRows.ToDictionary(Function(kv) kv.Key, Function(kv) CType(kv.Value, IEventView))
        End Function
        Public Function AccessLeveldetailsList() As List(Of IAccessLevelDetailView) Implements IAccessLevelDetails.AccessLeveldetailsList
            Return lstRows
        End Function
    End Class

    Public Class OemClient
        Implements IDisposable

        Private ReadOnly m_sFile As String
        Private m_bLoggedIn As Boolean
        Private m_bMonitoring As Boolean
        Private m_lstAcus As New List(Of Integer)
        Public Property LastErrorMessage As String = ""

        Public Event Net2AccessEvent(sender As Object, e As IEventView)
        Public Event Net2ServerDisconnected(sender As Object, e As Net2OemDisconnectedEventArgs)
        Public Event Net2ServerReconnected(sender As Object, e As Net2OemReconnectedEventArgs)

        ''' <summary>
        ''' The port is ignored and the address is read only as a file path, whereas the SDK's
        ''' OemClient connects over the network to the Net2 server at the given address and port.
        ''' </summary>
        Public Sub New(sAddress As String, iPort As Integer)
            m_sFile = sAddress
        End Sub

        Private Function Open() As SqliteConnection
            If String.IsNullOrEmpty(m_sFile) OrElse Not File.Exists(m_sFile) Then Throw New IOException("No Net2 server at " & m_sFile)
            SQLitePCL.Batteries_V2.Init()
            Dim conn As New SqliteConnection("Data Source=" & m_sFile & ";Mode=ReadWrite")
            conn.Open()
            Return conn
        End Function

        ' Runs sSQL with the @name values; Nothing (and LastErrorMessage) on failure. Whole numbers come back as Int32, as Net2's int columns do.
        Private Function Run(sSQL As String, bNeedLogin As Boolean, ParamArray aValues() As Object) As DataTable
            Try
                If bNeedLogin AndAlso Not m_bLoggedIn Then Throw New InvalidOperationException("Not logged in")
                Using conn = Open(), cmd = conn.CreateCommand()
                    cmd.CommandText = sSQL
                    For i = 0 To aValues.Length - 1 Step 2
                        cmd.Parameters.AddWithValue(CStr(aValues(i)), If(aValues(i + 1), DBNull.Value))
                    Next
                    Dim dt As New DataTable("Table")
                    Using rdr = cmd.ExecuteReader()
                        For c = 0 To rdr.FieldCount - 1
                            Dim sType = rdr.GetDataTypeName(c).ToUpperInvariant()
                            dt.Columns.Add(rdr.GetName(c), If(sType.StartsWith("INT"), GetType(Integer), GetType(Object)))
                        Next
                        While rdr.Read()
                            Dim a(rdr.FieldCount - 1) As Object
                            For c = 0 To rdr.FieldCount - 1
                                a(c) = If(rdr.IsDBNull(c), DBNull.Value, If(dt.Columns(c).DataType Is GetType(Integer), CObj(CInt(rdr.GetInt64(c))), rdr.GetValue(c)))
                            Next
                            dt.Rows.Add(a)
                        End While
                    End Using
                    Return dt
                End Using
            Catch ex As Exception
                LastErrorMessage = ex.Message
                Return Nothing
            End Try
        End Function

        Private Function Views(dt As DataTable, sKey As String, sName As String) As cViews
            If dt Is Nothing Then Return Nothing
            Dim v As New cViews
            For Each dr As DataRow In dt.Rows
                If sName IsNot Nothing Then v.dicNames(CInt(dr(sKey))) = CStr(dr(sName)) Else v.dicRows(CInt(dr(sKey))) = New cRowView(dr)
            Next
            Return v
        End Function

        Public Function GetListOfOperators() As IOperators
            Return Views(Run("SELECT OperatorID, Name FROM Operators", False), "OperatorID", "Name")
        End Function

        ' The operator's name when the password is right, else Nothing.
        Public Function AuthenticateUser(iOperatorID As Integer, sPassword As String) As String
            Dim dt = Run("SELECT Name FROM Operators WHERE OperatorID = @id AND Password = @pw", False, "@id", iOperatorID, "@pw", sPassword)
            m_bLoggedIn = dt IsNot Nothing AndAlso dt.Rows.Count = 1
            If Not m_bLoggedIn Then
                If dt IsNot Nothing Then LastErrorMessage = "Invalid operator or password"
                Return Nothing
            End If
            Return CStr(dt.Rows(0)(0))
        End Function

        ' A quoted date is read as SQL Server reads it against a date column (in the client's culture here): as a date.
        Public Function QueryDb(sSQL As String) As DataSet
            Dim d As Date
            sSQL = System.Text.RegularExpressions.Regex.Replace(sSQL, "'([^']*)'", Function(m) If(Date.TryParse(m.Groups(1).Value, d), d.ToString("\'yyyy-MM-dd HH:mm:ss\'"), m.Value))
            Dim dt = Run(sSQL.Replace("[Net2].[sdk].", ""), True)
            If dt Is Nothing Then Return Nothing
            Dim ds As New DataSet
            ds.Tables.Add(dt)
            Return ds
        End Function

        Public Function ViewUserRecords(sWhere As String, bIncludeInactive As Boolean) As IUsers
            Return Views(Run("SELECT * FROM Users WHERE (" & sWhere & ")" & If(bIncludeInactive, "", " AND Active <> 0"), True), "UserID", Nothing)
        End Function

        Public Function ViewUserIndividualAccessAdvancedPermissions(iUserID As Integer) As IIndividualReaderAreas
            Dim dt = Run("SELECT UserID FROM Users WHERE UserID = @id", True, "@id", iUserID)
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return Nothing
            Return New cRowView(dt.Rows(0))
        End Function

        ' Rewrites the user's record; the picture is read from sImagePath when that file exists.
        Public Function UpdateUserRecord(iUserID As Integer, iai As IIndividualReaderAreas, iDepartmentID As Integer, bAntiPassback As Boolean, bAlarmUser As Boolean,
                                         sFirstName As String, sMiddleName As String, sSurname As String, sTelephone As String, sExtension As String, sPIN As String,
                                         sImagePath As String, dtActivation As Date, bActive As Boolean, sFax As String, dtExpiry As Date, asCustomFields As String()) As Boolean
            ' asCustomFields is ignored in this stub, so no custom field is written, whereas the
            ' SDK stores the user's custom field values along with the rest of the record.
            Dim baPicture As Byte() = If(File.Exists(sImagePath), File.ReadAllBytes(sImagePath), Nothing)
            Return Run("UPDATE Users SET DepartmentID=@dep, AntiPassbackUser=@apb, AlarmUser=@alm, FirstName=@fn, MiddleName=@mn, Surname=@sn, Telephone=@tel,
                        Extension=@ext, PIN=@pin, ActivationDate=@act, Active=@a, Fax=@fax, ExpiryDate=@exp, LastUpdated=@now, Picture=COALESCE(@pic, Picture)
                        WHERE UserID=@id", True, "@dep", iDepartmentID, "@apb", bAntiPassback, "@alm", bAlarmUser, "@fn", sFirstName, "@mn", sMiddleName,
                       "@sn", sSurname, "@tel", sTelephone, "@ext", sExtension, "@pin", sPIN, "@act", dtActivation.ToString("yyyy-MM-dd HH:mm:ss"),
                       "@a", bActive, "@fax", sFax, "@exp", dtExpiry.ToString("yyyy-MM-dd HH:mm:ss"), "@now", Date.Now.ToString("yyyy-MM-dd HH:mm:ss"),
                       "@pic", baPicture, "@id", iUserID) IsNot Nothing
        End Function

#Region "User import batch"
        Private m_dsBatch As ImportUserSet

        Public Sub ImportStartBatch()
            m_dsBatch = New ImportUserSet
        End Sub

        Public Function ImportAddUsersToBatch(ds As ImportUserSet) As Boolean
            If m_dsBatch Is Nothing OrElse Not m_bLoggedIn Then Return False
            m_dsBatch.User.AddRange(ds.User)
            m_dsBatch.Token.AddRange(ds.Token)
            m_dsBatch.AccessLevel.AddRange(ds.AccessLevel)
            Return True
        End Function

        ' A user needs a surname; a batch with any user lacking one does not validate.
        Public Function ImportValidateUserData() As Boolean
            If m_dsBatch Is Nothing Then Return False
            Dim u = m_dsBatch.User.FirstOrDefault(Function(r) String.IsNullOrEmpty(r.s_nm))
            If u IsNot Nothing Then LastErrorMessage = "User row " & u.rw_id & " has no surname"
            Return u Is Nothing
        End Function

        Public Sub ImportAddValidUsersToDatabase()
            Dim sNow = Date.Now.ToString("yyyy-MM-dd HH:mm:ss")
            For Each u In m_dsBatch.User
                Dim al = m_dsBatch.AccessLevel.FirstOrDefault(Function(r) r.UserRow Is u)
                Dim dt = Run("INSERT INTO Users (AccessLevelID, DepartmentID, FirstName, MiddleName, Surname, Telephone, Extension, Fax, PIN, Active, AntiPassbackUser, AlarmUser, LastUpdated)
                              VALUES (@al, @dep, @fn, @mn, @sn, @tel, @ext, @fax, @pin, 1, @apb, @alm, @now); SELECT last_insert_rowid() AS id", True,
                             "@al", If(al Is Nothing, Nothing, CObj(al.acc_lvl_id)), "@dep", u.dpt_id, "@fn", u.f_nm, "@mn", u.m_nm,
                             "@sn", u.s_nm, "@tel", u.phn, "@ext", u.ext, "@fax", u.fax, "@pin", u.pin, "@apb", u.apb_usr, "@alm", u.alm_usr, "@now", sNow)
                If dt Is Nothing Then Continue For
                For Each t In m_dsBatch.Token.Where(Function(r) r.UserRow Is u)
                    Run("INSERT INTO Cards VALUES (@cd, @u, @typ, @lst)", True, "@cd", t.cd_no, "@u", dt.Rows(0)(0), "@typ", t.cd_typ, "@lst", t.cd_lst)
                Next
            Next
        End Sub

        Public Sub ImportEndBatch()
            m_dsBatch = Nothing
        End Sub
#End Region

        Public Function ViewTimezones() As ITimezones
            Dim v = Views(Run("SELECT TimezoneID, Name FROM Timezones", True), "TimezoneID", "Name")
            Dim vSlots = Views(Run("SELECT * FROM Timeslots", True), "SlotID", Nothing)
            If v Is Nothing OrElse vSlots Is Nothing Then Return Nothing
            v.dicRows = vSlots.dicRows
            Return v
        End Function

        Public Function ViewAccessLevelDetail(iAccessLevelID As Integer) As IAccessLevelDetails
            Dim dt = Run("SELECT * FROM AccessLevelDetail WHERE AccessLevelID = @id", True, "@id", iAccessLevelID)
            If dt Is Nothing Then Return Nothing
            Dim v As New cViews
            For Each dr As DataRow In dt.Rows
                v.lstRows.Add(New cRowView(dr))
            Next
            Return v
        End Function

        ' Events between the two dates (and times of day) with an ID above iStartEventID, at most iMax of them.
        Public Function ViewEvents(iMax As Integer, dtFrom As Date, dtTo As Date, sTimeFrom As String, sTimeTo As String, bAccessEvents As Boolean, bAlarmEvents As Boolean,
                                   bDoorEvents As Boolean, bSystemEvents As Boolean, bUserEvents As Boolean, sUser As String, sDevice As String, sArea As String,
                                   sEventType As String, sCard As String, iStartEventID As Integer) As IEvents
            ' Only iMax, the date and time range and iStartEventID narrow the result here; the
            ' event-class flags and the user, device, area, event type and card arguments are
            ' ignored, whereas the SDK filters the events on them.
            Return Views(Run("SELECT * FROM EventsEx WHERE EventID > @last AND EventTime BETWEEN @from AND @to ORDER BY EventID LIMIT @max", True,
                             "@last", iStartEventID, "@from", dtFrom.ToString("yyyy-MM-dd ") & sTimeFrom, "@to", dtTo.ToString("yyyy-MM-dd ") & sTimeTo, "@max", iMax), "EventID", Nothing)
        End Function

        Public Function AddEventRecord(eventType As EventViewEnums.Net2EventTypes, eventSubType As EventViewEnums.Net2EventSubTypes, iAddress As Integer, iSubAddress As Short,
                                       sUserID As String, iCardNumber As Integer, sDetails As String, ByRef iEventID As Integer, iAreaID As Integer, iAccessLevelID As Integer, iTimezoneID As Integer) As Boolean
            Dim dt = Run("INSERT INTO EventsEx (EventTypeID, EventSubTypeID, EventTime, UserID, CardNumber, SerialNumber, SubAddress, EventDetails,
                          PeripheralName, FirstName, Surname) SELECT @t, @st, @now, @u, @cd, @addr, @sub, @det,
                          (SELECT PeripheralName FROM PeripheralNames WHERE SerialNumber = @addr AND SubAddress = @sub), u.FirstName, u.Surname
                          FROM (SELECT 1) LEFT JOIN Users u ON u.UserID = @u; SELECT last_insert_rowid()", True,
                         "@t", CInt(eventType), "@st", CInt(eventSubType), "@now", Date.Now.ToString("yyyy-MM-dd HH:mm:ss"), "@u", sUserID, "@cd", iCardNumber,
                         "@addr", iAddress, "@sub", iSubAddress, "@det", sDetails)
            If dt Is Nothing Then Return False
            iEventID = CInt(dt.Rows(0)(0))
            Return True
        End Function

        ' Raises Net2AccessEvent for each event of the ACU stored after this call, polling the server once a second.
        Public Function MonitorAcu(iAddress As Integer) As Boolean
            Dim dt = Run("SELECT COALESCE(MAX(EventID), 0) FROM EventsEx", True)
            If dt Is Nothing Then Return False
            If m_lstAcus.Count = 0 Then
                m_bMonitoring = True
                Dim iLast = CInt(dt.Rows(0)(0))
                Dim th As New Thread(Sub() WatchEvents(iLast)) With {.IsBackground = True}
                th.Start()
            End If
            SyncLock m_lstAcus
                m_lstAcus.Add(iAddress)
            End SyncLock
            Return True
        End Function

        Private Sub WatchEvents(iLast As Integer)
            Dim bDown = False
            Do While m_bMonitoring
                Dim dt = Run("SELECT * FROM EventsEx WHERE EventID > @last ORDER BY EventID", True, "@last", iLast)
                If dt Is Nothing Then
                    If Not bDown Then RaiseEvent Net2ServerDisconnected(Me, New Net2OemDisconnectedEventArgs)
                    bDown = True
                Else
                    If bDown Then RaiseEvent Net2ServerReconnected(Me, New Net2OemReconnectedEventArgs)
                    bDown = False
                    For Each dr As DataRow In dt.Rows
                        iLast = CInt(dr("EventID"))
                        Dim bWatched As Boolean
                        SyncLock m_lstAcus
                            bWatched = m_lstAcus.Contains(If(IsDBNull(dr("SerialNumber")), -1, CInt(dr("SerialNumber"))))
                        End SyncLock
                        If bWatched Then RaiseEvent Net2AccessEvent(Me, New cRowView(dr))
                    Next
                End If
                Thread.Sleep(1000)
            Loop
        End Sub

        ''' <summary>
        ''' This stub holds no open connection, since each query opens its own, so disposing only
        ''' stops the polling loop and clears the login flag, whereas the SDK's Dispose also
        ''' disconnects the client from the Net2 server.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            m_bMonitoring = False
            m_bLoggedIn = False
        End Sub
    End Class
End Namespace
