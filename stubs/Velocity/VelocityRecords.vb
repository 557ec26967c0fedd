' Stands in for the Velocity SDK's records (people, credentials, filters, UDFs, access functions, doors) that 059
' VelocityDataManager reads and adds; kept in the server's JSON file (see VelocityServer.vb).
Imports Newtonsoft.Json
Imports VelocityAdapter.UserDefinedFields

Namespace VelocityAdapter.Filters
    Public Enum ComparisonOperator
        Equals = 0
        MoreThan = 1
    End Enum
    Public Enum LogicalOperator
        AND_ = 0
        OR_ = 1
    End Enum

    ' The queries a filter holds are applied in order, each joined to the ones before it by its logical operator.
    Public MustInherit Class cFilter
        Private ReadOnly m_lstQueries As New List(Of Tuple(Of Func(Of Object, Object), Object, ComparisonOperator, LogicalOperator))
        Protected Sub AddQueryOn(fnValue As Func(Of Object, Object), oValue As Object, eCompare As ComparisonOperator, eLogic As LogicalOperator)
            m_lstQueries.Add(Tuple.Create(fnValue, oValue, eCompare, eLogic))
        End Sub
        Friend Function Matches(o As Object) As Boolean
            Matches = True
            For i = 0 To m_lstQueries.Count - 1
                Dim q = m_lstQueries(i)
                Dim v = q.Item1(o)
                Dim iCmp = Comparer.Default.Compare(v, Convert.ChangeType(q.Item2, v.GetType()))
                Dim bQuery = If(q.Item3 = ComparisonOperator.Equals, iCmp = 0, iCmp > 0)
                Matches = If(i = 0, bQuery, If(q.Item4 = LogicalOperator.OR_, Matches OrElse bQuery, Matches AndAlso bQuery))
            Next
        End Function
    End Class
End Namespace

Namespace VelocityAdapter.UserDefinedFields
    Public Interface IUserDefinedFieldInfo
        ReadOnly Property Caption As String
        ReadOnly Property UserDefinedFieldID As Integer
    End Interface
    Public Class cUserDefinedFieldInfo
        Implements IUserDefinedFieldInfo
        Public Property Caption As String Implements IUserDefinedFieldInfo.Caption
        Public Property UserDefinedFieldID As Integer Implements IUserDefinedFieldInfo.UserDefinedFieldID
    End Class
    Public Interface IUserDefinedField
        ReadOnly Property Value As String
    End Interface
    Public Class cUserDefinedField
        Implements IUserDefinedField
        Public Property Value As String Implements IUserDefinedField.Value
    End Class
End Namespace

Namespace VelocityAdapter.People
    Public Enum PersonAttribute
        Version = 0
    End Enum
    Public Class PersonFilter
        Inherits Filters.cFilter
        Public Sub AddQuery(eAttribute As PersonAttribute, oValue As Object, eCompare As Filters.ComparisonOperator, eLogic As Filters.LogicalOperator)
            AddQueryOn(Function(p) CType(p, cPerson).Version, oValue, eCompare, eLogic)
        End Sub
    End Class
    Public Interface IPersonGroup
    End Interface

    Public Interface IPerson
        Property FirstName As String
        Property LastName As String
        ReadOnly Property PersonID As Integer
        ReadOnly Property PhotoID As Integer
        Function GetUserDefinedFieldByID(iID As Integer) As IUserDefinedField
        Function GetPhoto() As Byte()
        Sub SetPhoto(b As Byte())
        Sub Add()
        Sub Update()
        Function AddCredential() As Credential.ICredential
    End Interface
    Public Class cPerson
        Implements IPerson
        Private m_vs As VelocityServer
        Public Property PersonID As Integer Implements IPerson.PersonID
        Public Property FirstName As String Implements IPerson.FirstName
        Public Property LastName As String Implements IPerson.LastName
        Public Property PhotoID As Integer Implements IPerson.PhotoID
        Public Property Photo As Byte()
        ' When the person was last added or changed.
        Public Property Version As Date
        Public Property UserDefinedFields As New Dictionary(Of Integer, String)

        Friend Function SetServer(vs As VelocityServer) As cPerson
            m_vs = vs
            Return Me
        End Function
        Public Function GetUserDefinedFieldByID(iID As Integer) As IUserDefinedField Implements IPerson.GetUserDefinedFieldByID
            Return If(UserDefinedFields.ContainsKey(iID), New cUserDefinedField With {.Value = UserDefinedFields(iID)}, Nothing)
        End Function
        Public Function GetPhoto() As Byte() Implements IPerson.GetPhoto
            Return Photo
        End Function
        Public Sub SetPhoto(b As Byte()) Implements IPerson.SetPhoto
            Photo = b
            PhotoID = PersonID
        End Sub
        Public Sub Add() Implements IPerson.Add
            m_vs.Use(Function(st)
                         PersonID = If(st.People.Count = 0, 1, st.People.Max(Function(p) p.PersonID) + 1)
                         Version = Now
                         st.People.Add(Me)
                         Return PersonID
                     End Function, True)
        End Sub
        Public Sub Update() Implements IPerson.Update
            m_vs.Use(Function(st)
                         Version = Now
                         st.People(st.People.FindIndex(Function(p) p.PersonID = PersonID)) = Me
                         Return PersonID
                     End Function, True)
        End Sub
        Public Function AddCredential() As Credential.ICredential Implements IPerson.AddCredential
            Return New Credential.cCredential With {.PersonID = PersonID}.SetServer(m_vs)
        End Function
    End Class
End Namespace

Namespace VelocityAdapter.CredentialFunctions
    Public Interface IAccessFunction
        ReadOnly Property CredentialFunctionID As Integer
        ReadOnly Property GroupType As ObjectTypes
        ReadOnly Property GroupId As Integer
    End Interface
    Public Class cAccessFunction
        Implements IAccessFunction
        Public Property CredentialFunctionID As Integer Implements IAccessFunction.CredentialFunctionID
        Public Property GroupType As ObjectTypes Implements IAccessFunction.GroupType
        Public Property GroupId As Integer Implements IAccessFunction.GroupId
        Public Property FunctionType As Credential.AccessFunctionType
    End Class
End Namespace

Namespace VelocityAdapter.Credential
    Public Enum CredentialIDF
        Not_Checked = 0
    End Enum
    Public Enum AccessFunctionType
        UnrestrictedAccess = 0
    End Enum
    Public Enum CredentialAttribute
        CardHolder = 0
    End Enum
    Public Class CredentialFilter
        Inherits Filters.cFilter
        Public Sub AddQuery(eAttribute As CredentialAttribute, oValue As Object, eCompare As Filters.ComparisonOperator, eLogic As Filters.LogicalOperator)
            AddQueryOn(Function(c) CType(c, cCredential).PersonID, oValue, eCompare, eLogic)
        End Sub
    End Class

    Public Interface ICredential
        ReadOnly Property CredentialID As Integer
        ReadOnly Property PersonID As Integer
        Property CardData As String
        Property MATCH As String
        Property IDF As CredentialIDF
        ReadOnly Property IDFString As String
        Property HostDescription As String
        ReadOnly Property HostStatusComment As String
        ReadOnly Property HostExpirationUDF As Date?
        ReadOnly Property LastAccessTime As Date
        ReadOnly Property fDeactivated As Boolean
        ReadOnly Property AccessFunctions As IEnumerator(Of CredentialFunctions.IAccessFunction)
        Sub Add()
        Sub Update()
        Sub AddDoorGroupAccess(eType As AccessFunctionType, iGroupID As Integer)
    End Interface
    Public Class cCredential
        Implements ICredential
        Private m_vs As VelocityServer
        Public Property CredentialID As Integer Implements ICredential.CredentialID
        Public Property PersonID As Integer Implements ICredential.PersonID
        Public Property CardData As String Implements ICredential.CardData
        Public Property MATCH As String Implements ICredential.MATCH
        Public Property IDF As CredentialIDF Implements ICredential.IDF
        Public Property HostDescription As String Implements ICredential.HostDescription
        Public Property HostStatusComment As String Implements ICredential.HostStatusComment
        Public Property HostExpirationUDF As Date? Implements ICredential.HostExpirationUDF
        Public Property LastAccessTime As Date Implements ICredential.LastAccessTime
        Public Property fDeactivated As Boolean Implements ICredential.fDeactivated
        Public Property Functions As New List(Of CredentialFunctions.cAccessFunction)

        <JsonIgnore>
        Public ReadOnly Property IDFString As String Implements ICredential.IDFString
            Get
                Return IDF.ToString()
            End Get
        End Property
        <JsonIgnore>
        Public ReadOnly Property AccessFunctions As IEnumerator(Of CredentialFunctions.IAccessFunction) Implements ICredential.AccessFunctions
            Get
                Return New VelocityEnumerator(Of CredentialFunctions.IAccessFunction)(Functions)
            End Get
        End Property

        Friend Function SetServer(vs As VelocityServer) As cCredential
            m_vs = vs
            Return Me
        End Function
        Public Sub Add() Implements ICredential.Add
            m_vs.Use(Function(st)
                         CredentialID = If(st.Credentials.Count = 0, 1, st.Credentials.Max(Function(c) c.CredentialID) + 1)
                         st.Credentials.Add(Me)
                         Return CredentialID
                     End Function, True)
        End Sub
        Public Sub Update() Implements ICredential.Update
            m_vs.Use(Function(st)
                         st.Credentials(st.Credentials.FindIndex(Function(c) c.CredentialID = CredentialID)) = Me
                         Return CredentialID
                     End Function, True)
        End Sub
        ' Door group access is kept as a function-group access function of that group.
        Public Sub AddDoorGroupAccess(eType As AccessFunctionType, iGroupID As Integer) Implements ICredential.AddDoorGroupAccess
            Functions.Add(New CredentialFunctions.cAccessFunction With {.CredentialFunctionID = Functions.Count + 1, .GroupType = ObjectTypes.FunctionGroup, .GroupId = iGroupID, .FunctionType = eType})
        End Sub
    End Class
End Namespace

Namespace VelocityAdapter.Devices.Doors
    Public Interface IDoor
        ReadOnly Property ID As Integer
        ReadOnly Property Name As String
        ReadOnly Property Index As Integer
    End Interface
    Public Class cDoor
        Implements IDoor
        Public Property ID As Integer Implements IDoor.ID
        Public Property Name As String Implements IDoor.Name
        Public Property Index As Integer Implements IDoor.Index
    End Class
End Namespace
