' Converts database-style values that may be Nothing or DBNull into typed values with defaults,
' formats exceptions, finds application folders, and round-trips objects through BinaryFormatter
' and base64 text. Each NullTo function returns its default for Nothing or DBNull, and all but
' NullToString also do so for a value they cannot convert. GetExceptionText uses GetExceptionDepth
' for its standard stack-trace line limit.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

Namespace Utilities

    Public Module modGeneral

        Public Enum GetExceptionDepth
            const_STANDARD = 25
        End Enum

        Public Function NullToString(o As Object, Optional sDefault As String = "") As String
            If o Is Nothing OrElse IsDBNull(o) Then Return sDefault
            Return o.ToString()
        End Function

        Public Function NullToInteger(o As Object, Optional iDefault As Integer = 0) As Integer
            If o Is Nothing OrElse IsDBNull(o) Then Return iDefault
            Try
                ' CInt rounds halves to even, so 2.5 gives 2 and 3.5 gives 4; overflow or
                ' non-numeric text gives iDefault.
                Return CInt(o)
            Catch ex As Exception
                Return iDefault
            End Try
        End Function

        Public Function NullToDouble(o As Object, Optional dDefault As Double = 0) As Double
            If o Is Nothing OrElse IsDBNull(o) Then Return dDefault
            Try
                Return CDbl(o)
            Catch ex As Exception
                Return dDefault
            End Try
        End Function

        Public Function NullToBoolean(o As Object, Optional bDefault As Boolean = False) As Boolean
            If o Is Nothing OrElse IsDBNull(o) Then Return bDefault
            Try
                ' Numbers and numeric text convert with zero as False; text that is neither
                ' numeric nor True or False gives bDefault.
                Return CBool(o)
            Catch ex As Exception
                Return bDefault
            End Try
        End Function

        ''' <summary>
        ''' When left out, dtDefault is Date's default value, Date.MinValue.
        ''' </summary>
        Public Function NullToDate(o As Object, Optional dtDefault As Date = Nothing) As Date
            If o Is Nothing OrElse IsDBNull(o) Then Return dtDefault
            If TypeOf o Is Date Then Return CDate(o)
            Dim dt As Date
            ' Text is parsed under the current culture, so the same string can give different
            ' dates on different machines.
            If Date.TryParse(o.ToString(), dt) Then Return dt
            Return dtDefault
        End Function

        Public Function NullableToDate(o As Object) As Date?
            ' Returning Nothing here lets callers tell missing or unparseable input from a real
            ' date.
            If o Is Nothing OrElse IsDBNull(o) Then Return Nothing
            If TypeOf o Is Date Then Return CDate(o)
            Dim dt As Date
            If Date.TryParse(o.ToString(), dt) Then Return dt
            Return Nothing
        End Function

        ''' <summary>The message of ex and of its inner exceptions, then up to iDepth lines of its stack trace.</summary>
        Public Function GetExceptionText(ex As Exception, Optional iDepth As Integer = GetExceptionDepth.const_STANDARD) As String
            If ex Is Nothing Then Return ""
            Dim sText As String = ex.Message
            Dim exInner As Exception = ex.InnerException
            While exInner IsNot Nothing
                ' For example, "Load failed" with an inner "File not found" gives "Load failed ->
                ' File not found".
                sText &= " -> " & exInner.Message
                exInner = exInner.InnerException
            End While
            ' An exception that was never thrown has no stack trace, and an iDepth of zero or less
            ' leaves the trace out.
            If iDepth > 0 AndAlso ex.StackTrace IsNot Nothing Then
                ' The split handles both line endings, and empty entries are dropped so they do
                ' not count against iDepth.
                Dim aLines As String() = ex.StackTrace.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                sText &= vbCrLf & String.Join(vbCrLf, aLines.Take(iDepth))
            End If
            Return sText
        End Function

        Public Function GetExceptionText(ex As Exception, eDepth As GetExceptionDepth) As String
            Return GetExceptionText(ex, CInt(eDepth))
        End Function

        ''' <summary>The folder of the running program, ending in a separator.</summary>
        Public Function GetApplicationExecutablePath() As String
            ' Trimming and then adding the separator leaves exactly one at the end, whether or not
            ' BaseDirectory already had one.
            Return AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        End Function

        Public Function GetAppPath() As String
            Return GetApplicationExecutablePath()
        End Function

        ''' <summary>The program's data folder (shared by all users when bCommon), created when missing, ending in a separator.</summary>
        Public Function GetAndCreateAppDataPath(Optional bCommon As Boolean = True) As String
            Dim sRoot As String = Environment.GetFolderPath(If(bCommon, Environment.SpecialFolder.CommonApplicationData, Environment.SpecialFolder.ApplicationData))
            Dim sPath As String = Path.Combine(sRoot, "Ralvaria", "XPressEntry")
            ' CreateDirectory does nothing for an existing folder and also makes any missing
            ' parents.
            Directory.CreateDirectory(sPath)
            Return sPath & Path.DirectorySeparatorChar
        End Function

        ''' <summary>Binary-serializes o and returns it as base64 text ("" for Nothing).</summary>
        Public Function SerializeDatatoB64(o As Object) As String
            ' DeSerializeDataFromB64 turns this "" back into Nothing.
            If o Is Nothing Then Return ""
            Using ms As New MemoryStream()
                Dim bf As New BinaryFormatter()
                ' o's type must be serializable, or Serialize throws, and nothing here catches it.
                bf.Serialize(ms, o)
                Return Convert.ToBase64String(ms.ToArray())
            End Using
        End Function

        ''' <summary>The object serialized by SerializeDatatoB64, or Nothing for empty or unreadable text.</summary>
        Public Function DeSerializeDataFromB64(sData As String) As Object
            If String.IsNullOrEmpty(sData) Then Return Nothing
            Try
                Using ms As New MemoryStream(Convert.FromBase64String(sData))
                    Return New BinaryFormatter().Deserialize(ms)
                End Using
            Catch ex As Exception
                ' Bad base64, truncated data or an unloadable type all give Nothing, the same as
                ' empty input.
                Return Nothing
            End Try
        End Function

    End Module

End Namespace
