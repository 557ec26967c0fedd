' Stands in for the ACE SDK's ACEQuery: a SELECT on the stand-in ACE server's SQLite file (see AccessEngine.vb).
' The server's T-SQL forms are read as SQLite: [db].[schema]. prefixes dropped, LEFT( as ACE_LEFT(, SELECT TOP n as LIMIT n.
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

''' <summary>
''' Runs each Select as SQLite on the connection its AccessEngine holds after Login, rewriting the
''' T-SQL forms first. It keeps one reader: FetchNextRow advances it, and GetRowData reads a column
''' by name or index. A new Select or Reset disposes the previous reader, and failures are recorded
''' through the engine's SetError.
''' </summary>
Public Class ACEQuery
    Implements IDisposable

    Private ReadOnly m_Engine As AccessEngine
    Private m_Reader As SqliteDataReader

    Public Sub New(engine As AccessEngine)
        m_Engine = engine
    End Sub

    Public Function [Select](sFields As String, sTable As String, sWhere As String) As API_RETURN_CODES_CS
        Reset()
        If m_Engine.m_Conn Is Nothing Then Return m_Engine.SetError(API_RETURN_CODES_CS.API_E_NOT_LOGGED_IN)
        Dim sSQL As String = "SELECT " & sFields & " FROM " & sTable & If(String.IsNullOrWhiteSpace(sWhere), "", " WHERE " & sWhere)
        Try
            Dim cmd = m_Engine.m_Conn.CreateCommand()
            cmd.CommandText = ToSQLite(sSQL)
            m_Reader = cmd.ExecuteReader()
            Return m_Engine.SetError(API_RETURN_CODES_CS.API_S_SUCCESS)
        Catch ex As SqliteException
            Return m_Engine.SetError(API_RETURN_CODES_CS.API_E_QUERY_FAILED)
        End Try
    End Function

    Private Shared Function ToSQLite(sSQL As String) As String
        sSQL = Regex.Replace(Regex.Replace(sSQL, "(\[\w+\]\.){2}", ""), "\bLEFT\s*\(", "ACE_LEFT(", RegexOptions.IgnoreCase)
        Dim m = Regex.Match(sSQL, "SELECT\s+TOP\s+(\d+)\s+", RegexOptions.IgnoreCase)
        While m.Success
            Dim iDepth As Integer = 0, iEnd As Integer = sSQL.Length
            For i = m.Index + m.Length To sSQL.Length - 1
                If sSQL(i) = "("c Then iDepth += 1
                If sSQL(i) = ")"c Then
                    If iDepth = 0 Then iEnd = i : Exit For
                    iDepth -= 1
                End If
            Next
            sSQL = sSQL.Substring(0, iEnd) & " LIMIT " & m.Groups(1).Value & sSQL.Substring(iEnd)
            sSQL = sSQL.Remove(m.Index + 7, m.Length - 7)
            m = Regex.Match(sSQL, "SELECT\s+TOP\s+(\d+)\s+", RegexOptions.IgnoreCase)
        End While
        Return sSQL
    End Function

    Public Function FetchNextRow() As Boolean
        Return m_Reader IsNot Nothing AndAlso m_Reader.Read()
    End Function

    Public Function GetNumColumns() As Integer
        Return If(m_Reader Is Nothing, 0, m_Reader.FieldCount)
    End Function

    Public Function GetRowDescription(iColumn As Integer, desc As ACEColumnDescription) As API_RETURN_CODES_CS
        desc.columnName = m_Reader.GetName(iColumn)
        Return API_RETURN_CODES_CS.API_S_SUCCESS
    End Function

    Public Function GetRowData(sColumn As String, cv As ACEColumnValue) As API_RETURN_CODES_CS
        For i = 0 To m_Reader.FieldCount - 1
            If String.Equals(m_Reader.GetName(i), sColumn, StringComparison.OrdinalIgnoreCase) Then Return GetRowData(i, cv)
        Next
        cv.value = Nothing
        Return m_Engine.SetError(API_RETURN_CODES_CS.API_E_COLUMN_NOT_FOUND)
    End Function

    Public Function GetRowData(iColumn As Integer, cv As ACEColumnValue) As API_RETURN_CODES_CS
        cv.value = If(m_Reader.IsDBNull(iColumn), "", Convert.ToString(m_Reader.GetValue(iColumn)))
        Return API_RETURN_CODES_CS.API_S_SUCCESS
    End Function

    Public Sub Reset()
        If m_Reader IsNot Nothing Then m_Reader.Dispose()
        m_Reader = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Reset()
    End Sub
End Class
