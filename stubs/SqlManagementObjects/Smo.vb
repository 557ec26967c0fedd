' Stand-in for the SQL Server Management Objects (NuGet Microsoft.SqlServer.SqlManagementObjects): the part of
' Server/Database/Table/Scripter that the parts call, scripting a table's schema and data through the
' System.Data.SqlClient connection the program already holds (the real package binds only Microsoft.Data.SqlClient).
Imports System.Data.SqlClient
Imports System.Globalization
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Sdk.Sfc

Namespace Microsoft.SqlServer.Management.Common
    Public Class ServerConnection
        Public ReadOnly Property SqlConnectionObject As SqlConnection
        Public Sub New(conn As SqlConnection)
            SqlConnectionObject = conn
        End Sub
        Friend Function Query(sSQL As String) As DataTable
            If SqlConnectionObject.State <> ConnectionState.Open Then SqlConnectionObject.Open()
            Dim dt As New DataTable
            Using da As New SqlDataAdapter(sSQL, SqlConnectionObject)
                da.Fill(dt)
            End Using
            Return dt
        End Function
    End Class
End Namespace

Namespace Microsoft.SqlServer.Management.Sdk.Sfc
    ''' <summary>Server[@Name='s']/Database[@Name='d']/Table[@Name='t' and @Schema='dbo']</summary>
    Public Class Urn
        Public ReadOnly Property Value As String
        Public Sub New(sValue As String)
            Value = sValue
        End Sub
        Friend Function Attr(sLevel As String, sAttr As String) As String
            Dim m = System.Text.RegularExpressions.Regex.Match(Value, sLevel & "\[[^\]]*@" & sAttr & "='((?:[^']|'')*)'")
            Return m.Groups(1).Value.Replace("''", "'")
        End Function
    End Class
End Namespace

Namespace Microsoft.SqlServer.Management.Smo
    Public Class Server
        Public ReadOnly Property ConnectionContext As ServerConnection
        Public Sub New(conn As ServerConnection)
            ConnectionContext = conn
        End Sub
        ''' <summary>
        ''' Any name gives a new Database, even one the server lacks; SMO's Databases collection
        ''' gives Nothing for a name it does not hold.
        ''' </summary>
        Public ReadOnly Property Databases(sName As String) As Database
            Get
                Return New Database(Me, sName)
            End Get
        End Property
    End Class

    Public Class Database
        Public ReadOnly Property Name As String
        Private ReadOnly m_Server As Server
        Public Sub New(svr As Server, sName As String)
            m_Server = svr
            Name = sName
        End Sub
        ''' <summary>
        ''' Each read queries the server again and returns a new List, where SMO's Tables is a
        ''' TableCollection loaded once and kept.
        ''' </summary>
        Public ReadOnly Property Tables As List(Of Table)
            Get
                Dim lst As New List(Of Table)
                For Each dr As DataRow In m_Server.ConnectionContext.Query("SELECT s.name AS sch, t.name, t.is_ms_shipped FROM " & Q(Name) & ".sys.tables t JOIN " & Q(Name) & ".sys.schemas s ON s.schema_id = t.schema_id ORDER BY t.name").Rows
                    lst.Add(New Table With {.Name = dr("name"), .Schema = dr("sch"), .IsSystemObject = dr("is_ms_shipped"),
                        .Urn = String.Format("Server[@Name='{0}']/Database[@Name='{1}']/Table[@Name='{2}' and @Schema='{3}']", m_Server.ConnectionContext.SqlConnectionObject.DataSource, Name, dr("name"), dr("sch"))})
                Next
                Return lst
            End Get
        End Property
        Friend Shared Function Q(s As String) As String
            Return "[" & s.Replace("]", "]]") & "]"
        End Function
    End Class

    Public Class Table
        Public Property Name As String
        Public Property Schema As String
        Public Property IsSystemObject As Boolean
        Public Property Urn As String
    End Class

    Public Class ScriptingOptions
        Public Property IncludeIfNotExists As Boolean
        Public Property ScriptDrops As Boolean
        ''' <summary>
        ''' Read nowhere in this stub, so no dependent objects are scripted, as SMO does when this
        ''' is set.
        ''' </summary>
        Public Property WithDependencies As Boolean
        Public Property Indexes As Boolean
        ''' <summary>
        ''' Read nowhere here: foreign keys and check constraints never come out, where SMO scripts
        ''' them when this is set.
        ''' </summary>
        Public Property DriAllConstraints As Boolean
        Public Property ScriptData As Boolean
        Public Property ScriptSchema As Boolean = True
    End Class

    Public Class Scripter
        Public ReadOnly Property Options As New ScriptingOptions
        Private ReadOnly m_Server As Server
        Public Sub New(svr As Server)
            m_Server = svr
        End Sub

        ''' <summary>For each table: DROP (ScriptDrops), CREATE with its indexes (ScriptSchema), INSERTs of its rows (ScriptData).</summary>
        Public Iterator Function EnumScript(urns As Urn()) As IEnumerable(Of String)
            Dim cc = m_Server.ConnectionContext
            For Each u As Urn In urns
                If u Is Nothing Then Continue For
                Dim sDb = Database.Q(u.Attr("Database", "Name")), sSch = u.Attr("Table", "Schema"), sTbl = u.Attr("Table", "Name")
                Dim sFull = Database.Q(sSch) & "." & Database.Q(sTbl)
                Dim sObj = "OBJECT_ID(N'" & (sDb & "." & sFull).Replace("'", "''") & "')"
                Dim sExists = "IF " & If(Options.ScriptDrops, "", "NOT ") & "EXISTS (SELECT * FROM " & sDb & ".sys.objects WHERE object_id = " & sObj & " AND type in (N'U'))" & vbCrLf
                If Options.ScriptDrops Then
                    Yield If(Options.IncludeIfNotExists, sExists, "") & "DROP TABLE " & sFull
                    Continue For
                End If
                Dim dtCols = cc.Query("SELECT c.name, TYPE_NAME(c.user_type_id) AS tname, c.max_length, c.precision, c.scale, c.is_nullable, c.is_identity, d.definition FROM " & sDb & ".sys.columns c LEFT JOIN " & sDb & ".sys.default_constraints d ON d.object_id = c.default_object_id WHERE c.object_id = " & sObj & " ORDER BY c.column_id")
                If Options.ScriptSchema Then
                    Dim lst As New List(Of String)
                    For Each c As DataRow In dtCols.Rows
                        Dim sType As String = c("tname"), iLen As Integer = c("max_length")
                        If {"varchar", "char", "varbinary", "binary"}.Contains(sType) Then sType &= "(" & If(iLen = -1, "max", iLen.ToString()) & ")"
                        If {"nvarchar", "nchar"}.Contains(sType) Then sType &= "(" & If(iLen = -1, "max", (iLen \ 2).ToString()) & ")"
                        If {"decimal", "numeric"}.Contains(sType) Then sType &= "(" & c("precision") & ", " & c("scale") & ")"
                        ' Identity is always IDENTITY(1,1), whatever the column's seed and
                        ' increment, and a default becomes an unnamed inline DEFAULT; SMO keeps
                        ' the seed, the increment and the constraint's name.
                        lst.Add(vbTab & Database.Q(c("name")) & " " & Database.Q(sType) & If(c("is_identity"), " IDENTITY(1,1)", "") & If(c("is_nullable"), " NULL", " NOT NULL") & If(IsDBNull(c("definition")), "", " DEFAULT " & c("definition")))
                    Next
                    Dim sCreate = "CREATE TABLE " & sFull & "(" & vbCrLf & String.Join("," & vbCrLf, lst) & vbCrLf & ")"
                    Yield If(Options.IncludeIfNotExists, sExists & "BEGIN" & vbCrLf & sCreate & vbCrLf & "END", sCreate)
                    If Options.Indexes Then
                        ' Included columns are dropped and no INCLUDE or filter clause is written,
                        ' so an index keeps only its key columns, unlike SMO.
                        Dim dtIdx = cc.Query("SELECT i.name, i.is_unique, i.is_primary_key, i.type_desc, c.name AS col, ic.is_descending_key FROM " & sDb & ".sys.indexes i JOIN " & sDb & ".sys.index_columns ic ON ic.object_id = i.object_id AND ic.index_id = i.index_id JOIN " & sDb & ".sys.columns c ON c.object_id = ic.object_id AND c.column_id = ic.column_id WHERE i.object_id = " & sObj & " AND ic.is_included_column = 0 ORDER BY i.index_id, ic.key_ordinal")
                        For Each g In dtIdx.Rows.Cast(Of DataRow).GroupBy(Function(r) CStr(r("name")))
                            Dim r0 = g.First(), sCols = String.Join(", ", g.Select(Function(r) Database.Q(r("col")) & If(r("is_descending_key"), " DESC", " ASC")))
                            If r0("is_primary_key") Then
                                Yield "ALTER TABLE " & sFull & " ADD CONSTRAINT " & Database.Q(g.Key) & " PRIMARY KEY " & r0("type_desc") & " (" & sCols & ")"
                            Else
                                Yield "CREATE " & If(r0("is_unique"), "UNIQUE ", "") & r0("type_desc") & " INDEX " & Database.Q(g.Key) & " ON " & sFull & " (" & sCols & ")"
                            End If
                        Next
                    End If
                End If
                If Options.ScriptData Then
                    Dim bIdentity = dtCols.Rows.Cast(Of DataRow).Any(Function(r) r("is_identity"))
                    Dim dtData = cc.Query("SELECT * FROM " & sDb & "." & sFull)
                    Dim sCols = String.Join(", ", dtData.Columns.Cast(Of DataColumn).Select(Function(dc) Database.Q(dc.ColumnName)))
                    If bIdentity AndAlso dtData.Rows.Count > 0 Then Yield "SET IDENTITY_INSERT " & sFull & " ON"
                    For Each dr As DataRow In dtData.Rows
                        Yield "INSERT " & sFull & " (" & sCols & ") VALUES (" & String.Join(", ", dr.ItemArray.Select(AddressOf Literal)) & ")"
                    Next
                    If bIdentity AndAlso dtData.Rows.Count > 0 Then Yield "SET IDENTITY_INSERT " & sFull & " OFF"
                End If
            Next
        End Function

        Private Shared Function Literal(o As Object) As String
            Select Case True
                Case o Is Nothing OrElse IsDBNull(o) : Return "NULL"
                Case TypeOf o Is String OrElse TypeOf o Is Guid : Return "N'" & o.ToString().Replace("'", "''") & "'"
                Case TypeOf o Is Boolean : Return If(o, "1", "0")
                Case TypeOf o Is DateTime : Return "CAST(N'" & CType(o, DateTime).ToString("yyyy-MM-ddTHH:mm:ss.fff", CultureInfo.InvariantCulture) & "' AS DateTime)"
                Case TypeOf o Is Byte() : Return "0x" & BitConverter.ToString(o).Replace("-", "")
                Case Else : Return Convert.ToString(o, CultureInfo.InvariantCulture)
            End Select
        End Function
    End Class
End Namespace
