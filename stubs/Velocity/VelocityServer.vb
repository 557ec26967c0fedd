' Stands in for the Velocity SDK that 059 VelocityDataManager calls (VelocityAdapter, VelocityDoorGroups and
' VelocityFunctionGroups, all in this one assembly). The Velocity server is a JSON file <SQLServerInstance>/<DatabaseName>.json
' (people, credentials, UDFs, readers, door groups, master door groups, function groups, doors, time zones, reader groups,
' transactions, and the database password if any); a missing file is a server that is down. Sessions read it on each
' call and write back what they are given; integrated events are kept as transactions, which connected sessions raise.
Imports System.IO
Imports Newtonsoft.Json

Namespace VelocityAdapter
    Public Enum ObjectTypes
        FunctionGroup = 1
        EventEnable = 2
        TimeModel = 3
        AccessModel = 4
        MasterDoorGroup = 5
        FireZoneFunction = 6
    End Enum

    Public Class cVelocityStore
        Public Password As String = ""
        Public People As New List(Of People.cPerson)
        Public Credentials As New List(Of Credential.cCredential)
        Public UserDefinedFields As New List(Of UserDefinedFields.cUserDefinedFieldInfo)
        Public Readers As New List(Of VelocityDoorGroups.Readers.cReader)
        Public ReaderGroups As New List(Of VelocityDoorGroups.Readers.cReaderGroup)
        Public DoorGroups As New List(Of VelocityDoorGroups.Doors.cDoorGroup)
        Public MasterDoorGroups As New List(Of VelocityDoorGroups.MasterDoors.cMasterDoorGroup)
        Public FunctionGroups As New List(Of VelocityFunctionGroups.FunctionGroups.cFunctionGroup)
        Public Doors As New List(Of Devices.Doors.cDoor)
        Public TimeZones As New List(Of cTimeZone)
        Public Transactions As New List(Of cTransactionEvent)

        Private Shared ReadOnly s_oLock As New Object
        Friend Shared Function Use(Of T)(sFile As String, fn As Func(Of cVelocityStore, T), bSave As Boolean) As T
            SyncLock s_oLock
                If Not File.Exists(sFile) Then Throw New IOException("Cannot reach the Velocity server (" & sFile & ")")
                Dim st = JsonConvert.DeserializeObject(Of cVelocityStore)(File.ReadAllText(sFile))
                Use = fn(st)
                If bSave Then File.WriteAllText(sFile, JsonConvert.SerializeObject(st, Formatting.Indented))
            End SyncLock
        End Function
    End Class

    ' The SDK hands lists out as enumerators that the caller walks with MoveNext and rewinds with Reset.
    Public Class VelocityEnumerator(Of T)
        Implements IEnumerator(Of T), IEnumerable
        Private ReadOnly m_lst As List(Of T)
        Private m_i As Integer = -1
        Public Sub New(lst As IEnumerable(Of T))
            m_lst = New List(Of T)(lst)
        End Sub
        Public ReadOnly Property Current As T Implements IEnumerator(Of T).Current
            Get
                Return m_lst(m_i)
            End Get
        End Property
        Private ReadOnly Property CurrentObject As Object Implements IEnumerator.Current
            Get
                Return m_lst(m_i)
            End Get
        End Property
        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            m_i += 1
            Return m_i < m_lst.Count
        End Function
        Public Sub Reset() Implements IEnumerator.Reset
            m_i = -1
        End Sub
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Reset()
            Return Me
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
            m_lst.Clear()
        End Sub
    End Class

    Public Interface ITransactionEvent
        ReadOnly Property EventID As Integer
        ReadOnly Property UID1 As Integer
        ReadOnly Property Address As String
        ReadOnly Property ServerTime As Date
        ReadOnly Property TransactionType As Integer
    End Interface
    Public Class cTransactionEvent
        Implements ITransactionEvent
        Public Property EventID As Integer Implements ITransactionEvent.EventID
        Public Property UID1 As Integer Implements ITransactionEvent.UID1
        Public Property Address As String Implements ITransactionEvent.Address
        Public Property ServerTime As Date Implements ITransactionEvent.ServerTime
        ' 0 = a door transaction, 1 = an integrated event sent in through the SDK.
        Public Property TransactionType As Integer Implements ITransactionEvent.TransactionType
        Public Property P1 As String
        Public Property P2 As String
        Public Property P3 As String
        Public Property P4 As String
    End Class

    Public Interface IIntegratedEvent
        Property Address As String
        Property EventID As Integer
        Property P1 As String
        Property P2 As String
        Property P3 As String
        Property P4 As String
    End Interface
    Public Class cIntegratedEvent
        Implements IIntegratedEvent
        Public Property Address As String Implements IIntegratedEvent.Address
        Public Property EventID As Integer Implements IIntegratedEvent.EventID
        Public Property P1 As String Implements IIntegratedEvent.P1
        Public Property P2 As String Implements IIntegratedEvent.P2
        Public Property P3 As String Implements IIntegratedEvent.P3
        Public Property P4 As String Implements IIntegratedEvent.P4
    End Class

    Public Class cTimeZone
        Public Property TimeZoneID As Integer
        Public Property Name As String
    End Class

    Public Class VelocityRPC
        Private ReadOnly m_vs As VelocityServer
        Friend Sub New(vs As VelocityServer)
            m_vs = vs
        End Sub
        Public Function GetDoors() As VelocityEnumerator(Of Devices.Doors.IDoor)
            Return m_vs.Use(Function(st) New VelocityEnumerator(Of Devices.Doors.IDoor)(st.Doors), False)
        End Function
    End Class

    Public Class VelocityServer
        Private m_sFile As String = Nothing
        Private ReadOnly m_bLog As Boolean
        Private ReadOnly m_sLogPath As String
        Private m_tmrTransactions As Threading.Timer
        Private m_iTransactionsSeen As Integer
        Public Event SystemTransaction(e As ITransactionEvent)

        Public Sub New()
            Me.New(False, "")
        End Sub
        Public Sub New(bEnableLog As Boolean, sLogPath As String)
            m_bLog = bEnableLog
            m_sLogPath = sLogPath
        End Sub

        Private Sub Log(sMsg As String)
            If m_bLog AndAlso m_sLogPath <> "" Then File.AppendAllText(Path.Combine(m_sLogPath, "VelocityAdapter.log"), Now.ToString("s") & " " & sMsg & Environment.NewLine)
        End Sub

        Public Sub Connect(sSQLServerInstance As String, sDatabaseName As String, Optional sPassword As String = "")
            Dim sFile = Path.Combine(sSQLServerInstance, sDatabaseName & ".json")
            m_iTransactionsSeen = cVelocityStore.Use(sFile, Function(st)
                                                                If st.Password <> "" AndAlso st.Password <> sPassword Then Throw New UnauthorizedAccessException("Login failed for database " & sDatabaseName)
                                                                Return st.Transactions.Count
                                                            End Function, False)
            m_sFile = sFile
            m_tmrTransactions = New Threading.Timer(AddressOf RaiseNewTransactions, Nothing, 500, 500)
            Log("Connected to " & sFile)
        End Sub

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return m_sFile IsNot Nothing AndAlso File.Exists(m_sFile)
            End Get
        End Property

        Public Sub Disconnect()
            If m_tmrTransactions IsNot Nothing Then m_tmrTransactions.Dispose()
            Log("Disconnected from " & m_sFile)
            m_sFile = Nothing
        End Sub

        Friend Function Use(Of T)(fn As Func(Of cVelocityStore, T), bSave As Boolean) As T
            If m_sFile Is Nothing Then Throw New InvalidOperationException("Not connected to Velocity.")
            Return cVelocityStore.Use(m_sFile, fn, bSave)
        End Function

        Private Sub RaiseNewTransactions(o As Object)
            Try
                If Not IsConnected Then Return
                Dim lst = Use(Function(st) st.Transactions.Skip(m_iTransactionsSeen).ToList(), False)
                m_iTransactionsSeen += lst.Count
                For Each t In lst
                    RaiseEvent SystemTransaction(t)
                Next
            Catch ex As Exception
                Log("Transaction watch: " & ex.Message)
            End Try
        End Sub

        Public ReadOnly Property RPC As VelocityRPC
            Get
                Return New VelocityRPC(Me)
            End Get
        End Property

        Public Function GetUserDefinedFields() As List(Of UserDefinedFields.IUserDefinedFieldInfo)
            Return Use(Function(st) st.UserDefinedFields.Cast(Of UserDefinedFields.IUserDefinedFieldInfo).ToList(), False)
        End Function

        Public Function GetPersonFilter() As People.PersonFilter
            Return New People.PersonFilter
        End Function

        Public Function GetPersons(Optional f As People.PersonFilter = Nothing, Optional iTimeoutSeconds As Integer = 0) As VelocityEnumerator(Of People.IPerson)
            Return Use(Function(st) New VelocityEnumerator(Of People.IPerson)(st.People.Where(Function(p) f Is Nothing OrElse f.Matches(p)).Select(Function(p) p.SetServer(Me))), False)
        End Function

        Public Function GetNewPerson() As People.IPerson
            Return New People.cPerson().SetServer(Me)
        End Function

        Public Function GetCredentialFilter() As Credential.CredentialFilter
            Return New Credential.CredentialFilter
        End Function

        Public Function GetCredentials(Optional f As Credential.CredentialFilter = Nothing) As VelocityEnumerator(Of Credential.ICredential)
            Return Use(Function(st) New VelocityEnumerator(Of Credential.ICredential)(st.Credentials.Where(Function(c) f Is Nothing OrElse f.Matches(c)).Select(Function(c) c.SetServer(Me))), False)
        End Function

        Public Function GetIntegratedEvent() As IIntegratedEvent
            Return New cIntegratedEvent
        End Function

        Public Sub SendIntegratedEvent(ie As IIntegratedEvent)
            Use(Function(st)
                    st.Transactions.Add(New cTransactionEvent With {.EventID = ie.EventID, .Address = ie.Address, .ServerTime = Now, .TransactionType = 1, .P1 = ie.P1, .P2 = ie.P2, .P3 = ie.P3, .P4 = ie.P4})
                    Return st.Transactions.Count
                End Function, True)
            Log("Integrated event " & ie.EventID & " at " & ie.Address)
        End Sub
    End Class
End Namespace
