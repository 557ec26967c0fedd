' Converts between Json.NET token streams and nested Hashtable/ArrayList trees, and adds
' console-dump and string helpers around them. BuildObjectFromJSON reads one value recursively:
' objects become Hashtables, arrays become ArrayLists and scalars stay as raw token values.
' BuildJSONFromObject walks such a tree back out to a JsonWriter. ConvertDataRowToJSONString takes
' a different route, filling placeholders in a caller-supplied template with one DataRow's column
' values. The module keeps no state between calls.
Imports System.Data.Common
Imports Newtonsoft.Json
Imports Ralvaria.Models
Imports Ralvaria.Utilities

Module modJSON

    'this module attempts to help with creating a MS Access .mdb
    'from a JSON object (including building tables)

    Public Function BuildObjectFromJSON(ByVal reader As JsonReader) As Object
        ' The reader must already be on the first token of the value. On return it rests on that
        ' value's last token (the scalar, EndObject or EndArray), which is why each loop calls
        ' Read after recursing. Example: {"a":[1,2]} gives a Hashtable whose "a" entry is an
        ' ArrayList of two Int64 values.
        Select Case reader.TokenType
            'if START_OBJECT then I can recursively add mapped child pair
            Case JsonToken.StartObject
                Dim hashResult As Hashtable = New Hashtable()

                reader.Read() 'Start field
                While reader.TokenType <> JsonToken.EndObject
                    ' Here the reader is on a PropertyName token. A repeated key makes
                    ' Hashtable.Add throw.
                    Dim key As String = CType(reader.Value, String)
                    reader.Read()
                    hashResult.Add(key, BuildObjectFromJSON(reader))
                    reader.Read()
                End While
                Return hashResult
            'if START_ARRAY then I can recursively add entire array
            Case JsonToken.StartArray
                Dim result As ArrayList = New ArrayList()

                reader.Read()  'Start object

                While reader.TokenType <> JsonToken.EndArray
                    result.Add(BuildObjectFromJSON(reader))
                    reader.Read()
                End While
                Return result
                ' just add value
            Case Else
                Return reader.Value
        End Select
    End Function

    Public Sub BuildJSONFromObject(ByVal writer As Newtonsoft.Json.JsonWriter, ByVal objRoot As Object)

        ' Dispatch uses the exact runtime type name, so subclasses of these collections and other
        ' dictionary types fall through to WriteValue. objRoot must not be Nothing, because
        ' GetType is called on it; nulls are expected as DBNull.
        Select Case objRoot.GetType.Name
            Case "ArrayList"
                writer.WriteStartArray()
                For Each o As Object In CType(objRoot, IEnumerable)
                    BuildJSONFromObject(writer, o)
                Next
                writer.WriteEndArray()
            Case "Hashtable"
                writer.WriteStartObject()
                For Each de As DictionaryEntry In CType(objRoot, IEnumerable)
                    writer.WritePropertyName(de.Key.ToString())
                    BuildJSONFromObject(writer, de.Value)
                Next
                writer.WriteEndObject()
            Case "DBNull"
                writer.WriteNull()
            Case "DateTime"
                ' DateTime values are written as their ToString text, which follows the current
                ' culture.
                writer.WriteValue(objRoot.ToString())
            Case Else
                writer.WriteValue(objRoot)
        End Select

    End Sub

    ''' <summary>
    ''' Upper-cases the first character and lower-cases the rest, so "hELLO" becomes "Hello". Mid is
    ''' 1-based, so Mid(s, 2) is everything after the first character.
    ''' </summary>
    Public Function CapCase(ByVal sString)
        CapCase = UCase(modByteFunctions.Left(sString, 1)) & LCase(Mid(sString, 2))
    End Function

    Public Function CreateDatabaseFromJsonObj(ByVal ojbJSON As Object, Optional sNameDB As String = "TestDB.mdb", Optional sTable As String = "companies") As String
        Dim htmDBTypes As Hashtable
        Dim sFields As System.Text.StringBuilder

        Try
            ' Any existing database file is deleted first. The exception raised when no such file
            ' exists is swallowed.
            Microsoft.VisualBasic.FileSystem.Kill(sNameDB)
        Catch Ex As Exception
            Ex.Message.ToString()
        End Try

        ' Maps generic column type names to their Access DDL equivalents, as used in the CREATE
        ' TABLE sample below.
        htmDBTypes = New Hashtable
        htmDBTypes.Add("boolean", "Yes/No")
        htmDBTypes.Add("varchar(255)", "Text(255)")
        htmDBTypes.Add("datetime", "Date/Time")
        htmDBTypes.Add("Text", "Memo")

        'CREATE TABLE companies(
        '	Id	Text(255)	NOT NULL,
        '	Modified	Date/Time	NOT NULL,
        '	Deleted	Yes/No	NOT NULL,
        '	CompanyID	Text(255)	NOT NULL,
        '	CompanyName	Text(255)	NOT NULL,
        '	Address	Text(255)	NOT NULL,
        '	Telephone	Text(255)	NOT NULL,
        '	Email	Text(255)	NOT NULL,
        '	CEO	Text(255)	NOT NULL,
        '	CFO	Text(255)	NOT NULL
        ')
        sFields = New System.Text.StringBuilder("CREATE TABLE " & sTable & "(")

        Return "debug"

    End Function

    Public Sub PrintHashDetails(ByVal myList As Hashtable)

        Dim myEnumerator As System.Collections.IDictionaryEnumerator = myList.GetEnumerator()
        System.Console.WriteLine(ControlChars.Cr + ControlChars.Tab + "-KEY-" + ControlChars.Tab + "-VALUE-")

        While myEnumerator.MoveNext()
            System.Console.WriteLine(ControlChars.Tab + "{0}" + ControlChars.Tab + "{1}", myEnumerator.Key, myEnumerator.Value)
        End While

        System.Console.WriteLine()

    End Sub

    Public Sub PrintKeysAndValues(ByVal myList As Hashtable)

        Dim myEnumerator As System.Collections.IDictionaryEnumerator = myList.GetEnumerator()

        While myEnumerator.MoveNext()
            ' Each value must be enumerable and yield strings, or the casts throw.
            For Each s As String In CType(myEnumerator.Value, IEnumerable)

            Next
        End While

        System.Console.WriteLine()

    End Sub

    ' Uses the enumerator.
    Public Function FindHashKeyFromValue(ByVal oValue As Object, ByVal ht As Hashtable) As String
        ' Keys must be strings. The comparison is late-bound Object equality, and the first match
        ' in the Hashtable's unordered enumeration wins. String.Empty means no key matched.
        For Each key As String In ht.Keys
            If ht.Item(key) = oValue Then Return key
        Next
        Return String.Empty
    End Function

    Public Sub PrintValues(ByVal myList As IEnumerable)

        For Each obj In myList
            System.Console.Write("   {0}", obj)
        Next

        System.Console.WriteLine()

    End Sub

    ''in order to make an object, we need to sort out the column data types
    Public Function ConvertDataRowToJSONString(ByVal HeadStr As String, ByVal dr As DataRow, Optional ByVal lsExcludeColumns As List(Of String) = Nothing) As String

        Dim sbReturn As New System.Text.StringBuilder()

        ' HeadStr is a template in which each column's slot is the column name, then its index,
        ' then a ¾ marker; a column Active at index 2 has the slot "Active2¾". Every branch below
        ' replaces that slot with the column's formatted value.
        Dim strReturn As String = HeadStr
        sbReturn.Append("{")
        Dim DT As DataTable = dr.Table

        For i = 0 To DT.Columns.Count - 1

            ' Excluded columns are skipped entirely, so their placeholders stay in the output
            ' unchanged.
            If (lsExcludeColumns IsNot Nothing) Then

                Dim bExclude As Boolean = False
                For Each str As String In lsExcludeColumns

                    If str = DT.Columns(i).ColumnName Then
                        bExclude = True
                        Exit For
                    End If
                Next

                If bExclude = True Then Continue For
            End If

            Select Case DT.Columns(i).DataType.ToString()

                Case "System.DateTime"
                    ' A null date removes the placeholder and leaves nothing in its place.
                    If dr(i) Is DBNull.Value Then
                        strReturn = strReturn.Replace(DT.Columns(i).ColumnName + i.ToString() + "¾", "")
                        Continue For
                    End If
                    Dim date1 As DateTime = DirectCast(dr.Item(i), DateTime)

                    ' Dates become a comma list of year, month, day, hour, minute, second and
                    ' millisecond, with the month reduced by one to match the zero-based months of
                    ' a JavaScript Date argument list. March is written as 2.
                    strReturn = strReturn.Replace(DT.Columns(i).ColumnName + i.ToString() + "¾", date1.Year & "," & date1.Month - 1 & "," & date1.Day & "," & date1.Hour & "," & date1.Minute & "," & date1.Second & "," & date1.Millisecond)
                Case "System.Boolean"
                    ' True and False become lower-case true and false; DBNull becomes an empty
                    ' string.
                    strReturn = strReturn.Replace(DT.Columns(i).ColumnName + i.ToString() + "¾", dr(i).ToString().ToLower())
                Case "System.Byte[]"
                    'byte arrays e.g. images need to be passed a different way, using base64 string representation
                    Dim imgBase64 As String = ""
                    Try
                        ' A null or unconvertible value leaves an empty string.
                        If Not dr(i) Is DBNull.Value Then
                            imgBase64 = Convert.ToBase64String(dr(i))
                        End If
                    Catch ex As Exception
                        imgBase64 = ""
                    End Try
                    strReturn = strReturn.Replace(DT.Columns(i).ColumnName + i.ToString() + "¾", imgBase64)
                Case Else
                    Dim value = dr(i).ToString()
                    ' Backslashes are replaced first, so the backslashes added by later
                    ' replacements are not doubled again. VB literals keep each backslash as is:
                    ' one backslash becomes four, and a line feed becomes the three characters
                    ' \\n. Double quotes become the text ppp.
                    value = value.Replace("\", "\\\\")
                    value = value.Replace(ControlChars.Lf, "\\n")
                    value = value.Replace(ControlChars.Quote, "ppp")
                    ' will mainly be single quote strings, so convert those
                    value = value.Replace("'", "\'")
                    value = value.Replace(ControlChars.Cr, "\\r")
                    strReturn = strReturn.Replace(DT.Columns(i).ColumnName + i.ToString() + "¾", value)
            End Select


        Next

        ' The row is wrapped in braces and followed by a trailing comma, which the caller must
        ' deal with when joining rows. sbReturn holds only this one row.
        sbReturn.Append(strReturn + "},")
        Return sbReturn.ToString()
    End Function
End Module
