' Turns query results into a minimal PDF with no PDF library. TableToLines renders each DataTable
' as fixed-width text lines. LinesToPdf then splits those lines into pages and writes the PDF
' objects, the cross-reference table and the trailer by hand. GenerateReport calls the two in that
' order.
Imports System.IO
Imports System.Text

Namespace Global.XPressReports
    ''' <summary>Lays text lines out as a plain PDF: landscape A4 pages of Courier lines.</summary>
    Public Module modPdfText
        ''' <summary>
        ''' With 62 lines at 9 points of leading from y=565, the last line sits at 565 - 61*9 = 16,
        ''' just above the page's bottom edge.
        ''' </summary>
        Private Const LINES_PER_PAGE As Integer = 62
        ''' <summary>
        ''' Values longer than this are cut to fit.
        ''' </summary>
        Private Const MAX_COL_WIDTH As Integer = 30

        ''' <summary>The table as fixed-width text: a header line, a rule, then one line per row.</summary>
        Public Function TableToLines(dt As DataTable) As List(Of String)
            ' Each width is the longer of the column name and its longest value, capped at
            ' MAX_COL_WIDTH; e.g. "Name" with "Al" and "Bernadette" gives 10, and a column with no
            ' rows takes its name's length.
            Dim aWidths = dt.Columns.Cast(Of DataColumn)().Select(Function(c) Math.Min(MAX_COL_WIDTH,
                Math.Max(c.ColumnName.Length, dt.Rows.Cast(Of DataRow)().Select(Function(r) r(c).ToString().Length).DefaultIfEmpty(0).Max()))).ToArray()
            ' Each value is cut or padded to its column's width, and the values are joined with
            ' two spaces.
            Dim FormatRow = Function(aVals As IEnumerable(Of String)) String.Join("  ", aVals.Select(Function(s, i) If(s.Length > aWidths(i), s.Substring(0, aWidths(i)), s.PadRight(aWidths(i)))))
            ' The rule spans every width plus the two-space gaps, so widths 10 and 5 give 17; zero
            ' columns give an empty rule.
            Dim lst As New List(Of String) From {FormatRow(dt.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName)), New String("-"c, aWidths.Sum() + 2 * Math.Max(0, aWidths.Length - 1))}
            For Each dr As DataRow In dt.Rows
                ' NULLs print as empty and line breaks become spaces, so each row stays on one
                ' line.
                lst.Add(FormatRow(dr.ItemArray.Select(Function(o) If(o Is Nothing OrElse IsDBNull(o), "", o.ToString().Replace(vbCr, " ").Replace(vbLf, " ")))))
            Next
            Return lst
        End Function

        Public Function LinesToPdf(lstLines As List(Of String)) As Byte()
            ' A single-byte encoding keeps one byte per character, so /Length and the xref offsets
            ' stay exact in bytes.
            Dim enc As Encoding = Encoding.GetEncoding(28591)
            ' Object i+1 is lstObjects(i): the catalog is 1, the font is 3, and the page tree is
            ' 2, filled in once the pages are known.
            Dim lstObjects As New List(Of String) From {"<</Type/Catalog/Pages 2 0 R>>", "", "<</Type/Font/Subtype/Type1/BaseFont/Courier/Encoding/WinAnsiEncoding>>"}
            Dim lstKids As New List(Of String)
            For iStart As Integer = 0 To Math.Max(0, lstLines.Count - 1) Step LINES_PER_PAGE
                Dim sb As New StringBuilder("BT /F1 8 Tf 9 TL 30 565 Td" & vbLf)
                For Each sLine In lstLines.Skip(iStart).Take(LINES_PER_PAGE)
                    ' Backslashes are escaped before parentheses so the escapes added for
                    ' parentheses are not doubled.
                    sb.Append("(" & sLine.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") Tj T*" & vbLf)
                Next
                sb.Append("ET")
                Dim sStream = sb.ToString()
                lstObjects.Add("<</Length " & enc.GetByteCount(sStream) & ">>" & vbLf & "stream" & vbLf & sStream & vbLf & "endstream")
                ' Count here is the object number of the stream just added, so the first page's
                ' stream is object 4 and its page is object 5.
                lstObjects.Add("<</Type/Page/Parent 2 0 R/MediaBox[0 0 842 595]/Resources<</Font<</F1 3 0 R>>>>/Contents " & lstObjects.Count & " 0 R>>")
                lstKids.Add(lstObjects.Count & " 0 R")
            Next
            lstObjects(1) = "<</Type/Pages/Kids[" & String.Join(" ", lstKids) & "]/Count " & lstKids.Count & ">>"
            Using ms As New MemoryStream()
                Dim Write = Sub(s As String)
                                Dim b = enc.GetBytes(s)
                                ms.Write(b, 0, b.Length)
                            End Sub
                Write("%PDF-1.4" & vbLf)
                Dim lstOffsets As New List(Of Long)
                For i As Integer = 0 To lstObjects.Count - 1
                    lstOffsets.Add(ms.Position)
                    Write((i + 1) & " 0 obj" & vbLf & lstObjects(i) & vbLf & "endobj" & vbLf)
                Next
                Dim lXref As Long = ms.Position
                ' Entry 0 heads the free list. Each entry, with its trailing space and line feed,
                ' takes the 20 bytes PDF requires.
                Write("xref" & vbLf & "0 " & (lstObjects.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
                For Each l In lstOffsets
                    Write(l.ToString("0000000000") & " 00000 n " & vbLf)
                Next
                ' startxref gives the byte offset at which "xref" begins.
                Write("trailer" & vbLf & "<</Size " & (lstObjects.Count + 1) & "/Root 1 0 R>>" & vbLf & "startxref" & vbLf & lXref & vbLf & "%%EOF")
                Return ms.ToArray()
            End Using
        End Function
    End Module
End Namespace
