' Stands in for the Velocity SDK's VelocityDoorGroups (VelocityDGAdapter: readers, door groups, master door groups, time
' zones, reader groups) and VelocityFunctionGroups (VelocityFGAdapter) that 059 VelocityDataManager reads, over the
' server's JSON file (see VelocityServer.vb).
Imports Newtonsoft.Json
Imports VelocityAdapter

Namespace VelocityDoorGroups.Readers
    Public Interface IReader
        ReadOnly Property ReaderID As Integer
        ReadOnly Property ReaderName As String
        ReadOnly Property DoorName As String
        ReadOnly Property Address As String
        ReadOnly Property ReaderIndex As Integer
    End Interface
    Public Class cReader
        Implements IReader
        Public Property ReaderID As Integer Implements IReader.ReaderID
        Public Property ReaderName As String Implements IReader.ReaderName
        Public Property DoorName As String Implements IReader.DoorName
        Public Property Address As String Implements IReader.Address
        Public Property ReaderIndex As Integer Implements IReader.ReaderIndex
    End Class
    Public Interface IReaderGroup
        ReadOnly Property ReaderGroupID As Integer
    End Interface
    Public Class cReaderGroup
        Implements IReaderGroup
        Public Property ReaderGroupID As Integer Implements IReaderGroup.ReaderGroupID
        Public Property Name As String
        Public Property ReaderIDs As New List(Of Integer)
    End Class
End Namespace

Namespace VelocityDoorGroups.Doors
    Public Interface IDoorGroupDoor
        ReadOnly Property Reader As Readers.IReader
    End Interface
    Public Class cDoorGroupDoor
        Implements IDoorGroupDoor
        Public Property Reader As Readers.IReader Implements IDoorGroupDoor.Reader
    End Class
    Public Interface IDoorGroup
        ReadOnly Property DoorGroupID As Integer
        ReadOnly Property DoorGroupName As String
        ReadOnly Property Doors As IEnumerator(Of IDoorGroupDoor)
    End Interface
    Public Class cDoorGroup
        Implements IDoorGroup
        Public Property DoorGroupID As Integer Implements IDoorGroup.DoorGroupID
        Public Property DoorGroupName As String Implements IDoorGroup.DoorGroupName
        Public Property ReaderIDs As New List(Of Integer)
        Private m_lstDoors As New List(Of IDoorGroupDoor)
        <JsonIgnore>
        Public ReadOnly Property Doors As IEnumerator(Of IDoorGroupDoor) Implements IDoorGroup.Doors
            Get
                Return New VelocityEnumerator(Of IDoorGroupDoor)(m_lstDoors)
            End Get
        End Property
        Friend Function Resolve(st As cVelocityStore) As cDoorGroup
            m_lstDoors = st.Readers.Where(Function(r) ReaderIDs.Contains(r.ReaderID)).Select(Function(r) CType(New cDoorGroupDoor With {.Reader = r}, IDoorGroupDoor)).ToList()
            Return Me
        End Function
    End Class
End Namespace

Namespace VelocityDoorGroups.MasterDoors
    Public Interface IMasterDoorGroup
        ReadOnly Property MasterDoorGroupID As Integer
        ReadOnly Property MasterDoorGroupName As String
        ReadOnly Property DoorGroups As IEnumerator(Of Doors.IDoorGroup)
    End Interface
    Public Class cMasterDoorGroup
        Implements IMasterDoorGroup
        Public Property MasterDoorGroupID As Integer Implements IMasterDoorGroup.MasterDoorGroupID
        Public Property MasterDoorGroupName As String Implements IMasterDoorGroup.MasterDoorGroupName
        Public Property DoorGroupIDs As New List(Of Integer)
        Private m_lstGroups As New List(Of Doors.IDoorGroup)
        <JsonIgnore>
        Public ReadOnly Property DoorGroups As IEnumerator(Of Doors.IDoorGroup) Implements IMasterDoorGroup.DoorGroups
            Get
                Return New VelocityEnumerator(Of Doors.IDoorGroup)(m_lstGroups)
            End Get
        End Property
        Friend Function Resolve(st As cVelocityStore) As cMasterDoorGroup
            m_lstGroups = st.DoorGroups.Where(Function(g) DoorGroupIDs.Contains(g.DoorGroupID)).Select(Function(g) CType(g.Resolve(st), Doors.IDoorGroup)).ToList()
            Return Me
        End Function
    End Class
End Namespace

Namespace VelocityDoorGroups
    ' Reads the door-group tables of the server the session is connected to, logged in with Windows authentication
    ' or with the database password.
    Public Class VelocityDGAdapter
        Private m_vs As VelocityServer
        Public Sub Init(vs As VelocityServer, bWindowsAuthentication As Boolean, bEnableLog As Boolean)
            m_vs = vs
        End Sub
        Public Sub Init(vs As VelocityServer, sPassword As String, bEnableLog As Boolean)
            vs.Use(Function(st)
                       If st.Password <> "" AndAlso st.Password <> sPassword Then Throw New UnauthorizedAccessException("Login failed for the door group adapter")
                       Return True
                   End Function, False)
            m_vs = vs
        End Sub
        Public Function GetReaders() As VelocityEnumerator(Of Readers.IReader)
            Return m_vs.Use(Function(st) New VelocityEnumerator(Of Readers.IReader)(st.Readers), False)
        End Function
        Public Function GetReaderGroups() As VelocityEnumerator(Of Readers.IReaderGroup)
            Return m_vs.Use(Function(st) New VelocityEnumerator(Of Readers.IReaderGroup)(st.ReaderGroups), False)
        End Function
        Public Function GetTimeZones() As VelocityEnumerator(Of cTimeZone)
            Return m_vs.Use(Function(st) New VelocityEnumerator(Of cTimeZone)(st.TimeZones), False)
        End Function
        Public Function GetDoorGroups() As VelocityEnumerator(Of Doors.IDoorGroup)
            Return m_vs.Use(Function(st) New VelocityEnumerator(Of Doors.IDoorGroup)(st.DoorGroups.Select(Function(g) g.Resolve(st))), False)
        End Function
        Public Function GetMasterDoorGroups() As VelocityEnumerator(Of MasterDoors.IMasterDoorGroup)
            Return m_vs.Use(Function(st) New VelocityEnumerator(Of MasterDoors.IMasterDoorGroup)(st.MasterDoorGroups.Select(Function(g) g.Resolve(st))), False)
        End Function
    End Class
End Namespace

Namespace VelocityFunctionGroups.FunctionGroups
    Public Interface IFunctionGroup
        ReadOnly Property Id As Integer
        ReadOnly Property Name As String
    End Interface
    Public Class cFunctionGroup
        Implements IFunctionGroup
        Public Property Id As Integer Implements IFunctionGroup.Id
        Public Property Name As String Implements IFunctionGroup.Name
    End Class
End Namespace

Namespace VelocityFunctionGroups
    Public Class VelocityFGAdapter
        Private ReadOnly m_dg As New VelocityDoorGroups.VelocityDGAdapter
        Private m_vs As VelocityServer
        Public Sub Init(vs As VelocityServer, bWindowsAuthentication As Boolean, bEnableLog As Boolean)
            m_dg.Init(vs, bWindowsAuthentication, bEnableLog)
            m_vs = vs
        End Sub
        Public Sub Init(vs As VelocityServer, sPassword As String, bEnableLog As Boolean)
            m_dg.Init(vs, sPassword, bEnableLog)
            m_vs = vs
        End Sub
        Public Function GetFunctionGroups() As VelocityEnumerator(Of FunctionGroups.IFunctionGroup)
            Return m_vs.Use(Function(st) New VelocityEnumerator(Of FunctionGroups.IFunctionGroup)(st.FunctionGroups), False)
        End Function
    End Class
End Namespace
