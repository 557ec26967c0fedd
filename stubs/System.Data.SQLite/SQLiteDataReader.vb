' Stands in for System.Data.SQLite's SQLiteDataReader: Microsoft.Data.Sqlite's reader, with System.Data.SQLite's
' typing of declared column types (BOOL/BOOLEAN/BIT/YESNO/LOGICAL as Boolean, DATE/DATETIME/TIMESTAMP/SMALLDATE as DateTime,
' GUID/UNIQUEIDENTIFIER as Guid from its text or its 16 bytes).
Imports System.Data.Common
Imports System.Globalization

Namespace Global.System.Data.SQLite

    Public Class SQLiteDataReader
        Inherits DbDataReader

        Private ReadOnly m_rdr As DbDataReader

        Public Sub New(rdr As DbDataReader)
            m_rdr = rdr
        End Sub

        Private Function MappedType(i As Integer) As Type
            Select Case If(m_rdr.GetDataTypeName(i), "").Split("("c)(0).Trim().ToUpperInvariant()
                Case "BOOL", "BOOLEAN", "BIT", "YESNO", "LOGICAL" : Return GetType(Boolean)
                Case "DATE", "DATETIME", "TIMESTAMP", "SMALLDATE" : Return GetType(DateTime)
                Case "GUID", "UNIQUEIDENTIFIER" : Return GetType(Guid)
                Case Else : Return Nothing
            End Select
        End Function

        ' A column that declares no type (an expression, a PRAGMA's) is typed by its first value, and a NULL there reads as
        ' BLOB: such a column holds any value.
        Public Overrides Function GetFieldType(i As Integer) As Type
            ' The turn from Byte() to Object applies to declared BLOB columns as well, where
            ' System.Data.SQLite reports Byte() for them.
            Dim t As Type = If(MappedType(i), m_rdr.GetFieldType(i))
            Return If(t Is GetType(Byte()), GetType(Object), t)
        End Function

        Public Overrides Function GetValue(i As Integer) As Object
            Dim o As Object = m_rdr.GetValue(i)
            Dim t As Type = MappedType(i)
            If t Is Nothing OrElse TypeOf o Is DBNull Then Return o
            If t Is GetType(Boolean) Then Return If(TypeOf o Is String, CStr(o) = "1" OrElse String.Equals(CStr(o), "true", StringComparison.OrdinalIgnoreCase), Convert.ToInt64(o) <> 0)
            If t Is GetType(Guid) Then Return If(TypeOf o Is String, New Guid(CStr(o)), If(TypeOf o Is Byte() AndAlso CType(o, Byte()).Length = 16, New Guid(CType(o, Byte())), o))
            If TypeOf o Is String Then Return DateTime.Parse(CStr(o), CultureInfo.InvariantCulture)
            Return o
        End Function

        Public Overrides Function GetValues(values() As Object) As Integer
            Dim n As Integer = Math.Min(values.Length, FieldCount)
            For i As Integer = 0 To n - 1
                values(i) = GetValue(i)
            Next
            Return n
        End Function

        Default Public Overrides ReadOnly Property Item(i As Integer) As Object
            Get
                Return GetValue(i)
            End Get
        End Property

        Default Public Overrides ReadOnly Property Item(sName As String) As Object
            Get
                Return GetValue(GetOrdinal(sName))
            End Get
        End Property

        Public Overrides Function GetBoolean(i As Integer) As Boolean
            Return CBool(GetValue(i))
        End Function

        Public Overrides Function GetDateTime(i As Integer) As DateTime
            Return CDate(GetValue(i))
        End Function

        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return m_rdr.FieldCount
            End Get
        End Property

        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return m_rdr.HasRows
            End Get
        End Property

        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return m_rdr.IsClosed
            End Get
        End Property

        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return m_rdr.RecordsAffected
            End Get
        End Property

        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return m_rdr.Depth
            End Get
        End Property

        Public Overrides Function Read() As Boolean
            Return m_rdr.Read()
        End Function

        Public Overrides Function NextResult() As Boolean
            Return m_rdr.NextResult()
        End Function

        Public Overrides Sub Close()
            m_rdr.Close()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then m_rdr.Dispose()
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' The schema table comes straight from the wrapped reader, so its DataType column does not
        ''' show the Boolean, DateTime and Guid mapping that GetFieldType applies, where
        ''' System.Data.SQLite's schema table shows its own mapping.
        ''' </summary>
        Public Overrides Function GetSchemaTable() As DataTable
            Return m_rdr.GetSchemaTable()
        End Function

        Public Overrides Function GetName(i As Integer) As String
            Return m_rdr.GetName(i)
        End Function

        Public Overrides Function GetOrdinal(sName As String) As Integer
            Return m_rdr.GetOrdinal(sName)
        End Function

        Public Overrides Function GetDataTypeName(i As Integer) As String
            Return m_rdr.GetDataTypeName(i)
        End Function

        Public Overrides Function IsDBNull(i As Integer) As Boolean
            Return m_rdr.IsDBNull(i)
        End Function

        Public Overrides Function GetByte(i As Integer) As Byte
            Return m_rdr.GetByte(i)
        End Function

        Public Overrides Function GetBytes(i As Integer, dataOffset As Long, buffer() As Byte, bufferOffset As Integer, length As Integer) As Long
            Return m_rdr.GetBytes(i, dataOffset, buffer, bufferOffset, length)
        End Function

        Public Overrides Function GetChar(i As Integer) As Char
            Return m_rdr.GetChar(i)
        End Function

        Public Overrides Function GetChars(i As Integer, dataOffset As Long, buffer() As Char, bufferOffset As Integer, length As Integer) As Long
            Return m_rdr.GetChars(i, dataOffset, buffer, bufferOffset, length)
        End Function

        Public Overrides Function GetDecimal(i As Integer) As Decimal
            Return m_rdr.GetDecimal(i)
        End Function

        Public Overrides Function GetDouble(i As Integer) As Double
            Return m_rdr.GetDouble(i)
        End Function

        Public Overrides Function GetFloat(i As Integer) As Single
            Return m_rdr.GetFloat(i)
        End Function

        Public Overrides Function GetGuid(i As Integer) As Guid
            Return m_rdr.GetGuid(i)
        End Function

        Public Overrides Function GetInt16(i As Integer) As Short
            Return m_rdr.GetInt16(i)
        End Function

        Public Overrides Function GetInt32(i As Integer) As Integer
            Return m_rdr.GetInt32(i)
        End Function

        Public Overrides Function GetInt64(i As Integer) As Long
            Return m_rdr.GetInt64(i)
        End Function

        Public Overrides Function GetString(i As Integer) As String
            Return m_rdr.GetString(i)
        End Function

        Public Overrides Function GetEnumerator() As IEnumerator
            Return New DbEnumerator(Me)
        End Function
    End Class

End Namespace
