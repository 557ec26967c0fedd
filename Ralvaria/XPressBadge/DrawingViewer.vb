' Renders an XML badge layout to bitmaps for the screen and the printer. Parse keeps the checked
' layout, ToBitmap draws one side at a given resolution through DrawSide, and OnPaint and
' ToPrinter both draw through ToBitmap. Each draw records the bitmap size in m_szLast, which
' GetBadgeWidth, GetBadgeHeight and SizeImageToArea rely on, so those sizes are zero until a first
' draw after Parse or ClearBadge.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.IO
Imports System.Xml.Linq
Imports XPressBadge.VM

Namespace Global.XPressBadge.Controls

    ''' <summary>
    ''' Draws a badge layout (badge_layouts.badge_data). The layout is XML, lengths in hundredths of an inch:
    ''' &lt;Badge Width="338" Height="213"&gt; with a &lt;Front&gt; and an optional &lt;Back&gt; (attribute Background="#RRGGBB"), each holding
    ''' &lt;Rectangle X Y Width Height Fill Stroke/&gt;, &lt;Image X Y Width Height Field|Source(base64)/&gt; and
    ''' &lt;Text X Y Width Height Font Size Bold Color Align&gt;text with {field} tokens&lt;/Text&gt;, drawn in that order.
    ''' </summary>
    Public Class DrawingViewer
        Inherits UserControl

        ''' <summary>
        ''' The parsed layout root, or Nothing before a successful Parse or after ClearBadge;
        ''' nothing is drawn while it is Nothing.
        ''' </summary>
        Private m_xLayout As XElement = Nothing
        ''' <summary>
        ''' Pixel size of the bitmap ToBitmap last made, whichever caller made it.
        ''' </summary>
        Private m_szLast As Size = Size.Empty

        Public Sub InitializeComponent()
            DoubleBuffered = True
            BackColor = Color.White
        End Sub

        Public Sub ClearBadge()
            m_xLayout = Nothing
            m_szLast = Size.Empty
            Invalidate()
        End Sub

        ''' <summary>Reads the layout; False with sErr when it is not a badge layout.</summary>
        Public Function Parse(ByVal sLayout As String, ByRef sErr As String, ByVal sApplication As String) As Boolean
            Try
                Dim x As XElement = XElement.Parse(sLayout)
                ' Only the root name and the presence of Front are checked; everything else is
                ' read while drawing, and a failed Parse keeps the previous layout.
                If x.Name.LocalName <> "Badge" OrElse x.Element("Front") Is Nothing Then
                    sErr = "Not a badge layout"
                    Return False
                End If
                m_xLayout = x
                Invalidate()
                Return True
            Catch ex As Exception
                sErr = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>Pixel width of the last drawn badge.</summary>
        Public Function GetBadgeWidth() As Integer
            Return m_szLast.Width
        End Function

        Public Function GetBadgeHeight() As Integer
            Return m_szLast.Height
        End Function

        Public Function ToBitmap(ByVal bFront As Boolean, ByVal iResolution As Integer) As Bitmap
            Return ToBitmap(Nothing, bFront, iResolution)
        End Function

        ''' <summary>The chosen side drawn at iResolution dots per inch, {field} tokens and image fields filled from row.</summary>
        Public Function ToBitmap(ByVal row As DataRowSelect, ByVal bFront As Boolean, ByVal iResolution As Integer) As Bitmap
            If m_xLayout Is Nothing Then Return Nothing
            If iResolution <= 0 Then iResolution = 96
            ' Layout lengths are hundredths of an inch, so the scale is dots per hundredth: at 300
            ' dpi dScale is 3 and a Width of 338 gives a 1014-pixel bitmap; each side is at least
            ' one pixel.
            Dim dScale As Single = iResolution / 100.0F
            Dim bmp As New Bitmap(Math.Max(1, CInt(Num(m_xLayout, "Width") * dScale)), Math.Max(1, CInt(Num(m_xLayout, "Height") * dScale)))
            bmp.SetResolution(iResolution, iResolution)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.SmoothingMode = SmoothingMode.AntiAlias
                g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
                DrawSide(g, m_xLayout.Element(If(bFront, "Front", "Back")), row, dScale)
            End Using
            m_szLast = bmp.Size
            Return bmp
        End Function

        Private Shared Function Num(ByVal x As XElement, ByVal sAttr As String) As Single
            Dim s As String = CStr(x.Attribute(sAttr))
            ' A missing or empty attribute counts as 0; numbers use the invariant culture, so
            ' "2.5" reads the same under any locale.
            Return If(String.IsNullOrEmpty(s), 0, Single.Parse(s, Globalization.CultureInfo.InvariantCulture))
        End Function

        Private Shared Function Col(ByVal x As XElement, ByVal sAttr As String, ByVal cDefault As Color) As Color
            Dim s As String = CStr(x.Attribute(sAttr))
            Return If(String.IsNullOrEmpty(s), cDefault, ColorTranslator.FromHtml(s))
        End Function

        Private Shared Sub DrawSide(ByVal g As Graphics, ByVal xSide As XElement, ByVal row As DataRowSelect, ByVal dScale As Single)
            ' The bitmap is cleared to the side's Background, white when absent or when the side
            ' is missing, and elements then draw in document order, so later ones cover earlier
            ' ones.
            g.Clear(If(xSide Is Nothing, Color.White, Col(xSide, "Background", Color.White)))
            If xSide Is Nothing Then Exit Sub
            For Each x As XElement In xSide.Elements()
                Dim rc As New RectangleF(Num(x, "X") * dScale, Num(x, "Y") * dScale, Num(x, "Width") * dScale, Num(x, "Height") * dScale)
                Select Case x.Name.LocalName
                    Case "Rectangle"
                        Using br As New SolidBrush(Col(x, "Fill", Color.Transparent))
                            g.FillRectangle(br, rc)
                        End Using
                        If x.Attribute("Stroke") IsNot Nothing Then
                            ' The stroke is one hundredth of an inch wide at any resolution.
                            Using pen As New Pen(Col(x, "Stroke", Color.Black), dScale)
                                g.DrawRectangle(pen, rc.X, rc.Y, rc.Width, rc.Height)
                            End Using
                        End If
                    Case "Image"
                        Dim bData As Byte() = Nothing
                        ' Field takes precedence when a record is given; without a record Source
                        ' is used, while a field value that is missing, null or not a byte array
                        ' leaves the element undrawn.
                        If x.Attribute("Field") IsNot Nothing AndAlso row IsNot Nothing Then
                            bData = TryCast(row(CStr(x.Attribute("Field"))), Byte())
                        ElseIf x.Attribute("Source") IsNot Nothing Then
                            bData = Convert.FromBase64String(CStr(x.Attribute("Source")))
                        End If
                        If bData Is Nothing OrElse bData.Length = 0 Then Continue For
                        Using ms As New MemoryStream(bData), img As Image = Image.FromStream(ms)
                            ' Fits the image into its box without distortion and centres it: a
                            ' 600x400 image in a 300x100 box gives f = 0.25, drawn 150x100 and
                            ' shifted 75 pixels right.
                            Dim f As Single = Math.Min(rc.Width / img.Width, rc.Height / img.Height)
                            g.DrawImage(img, rc.X + (rc.Width - img.Width * f) / 2, rc.Y + (rc.Height - img.Height * f) / 2, img.Width * f, img.Height * f)
                        End Using
                    Case "Text"
                        ' Replaces each {word} token with the record's value, or "" for a missing
                        ' column or null; without a record the tokens stay as written, which is
                        ' what OnPaint shows.
                        Dim sText As String = Global.System.Text.RegularExpressions.Regex.Replace(x.Value, "\{(\w+)\}",
                            Function(m) If(row Is Nothing, m.Value, If(row(m.Groups(1).Value), "").ToString()))
                        Dim fSize As Single = If(x.Attribute("Size") Is Nothing, 10, Num(x, "Size"))
                        ' Size is in points, default 10, turned into pixels: 10 pt at 300 dpi is
                        ' 10 × 3 × 100 / 72 ≈ 41.7 pixels, one tenth-inch-ish 10/72 inch. Bold
                        ' applies only to the exact text "true".
                        Using fnt As New Font(If(CStr(x.Attribute("Font")), "Arial"), fSize * dScale * 100 / 72, If(CStr(x.Attribute("Bold")) = "true", FontStyle.Bold, FontStyle.Regular), GraphicsUnit.Pixel),
                              br As New SolidBrush(Col(x, "Color", Color.Black)),
                              sf As New StringFormat()
                            ' Align takes Center or Right; anything else, or no attribute, aligns
                            ' left.
                            sf.Alignment = If(CStr(x.Attribute("Align")) = "Center", StringAlignment.Center, If(CStr(x.Attribute("Align")) = "Right", StringAlignment.Far, StringAlignment.Near))
                            g.DrawString(sText, fnt, br, rc, sf)
                        End Using
                End Select
            Next
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            If m_xLayout Is Nothing Then Exit Sub
            ' Each paint builds a new bitmap at the screen's DPI, which also updates m_szLast.
            Using bmp As Bitmap = ToBitmap(True, CInt(e.Graphics.DpiX))
                e.Graphics.DrawImage(bmp, 0, 0, bmp.Width, bmp.Height)
            End Using
        End Sub

        ''' <summary>Prints the front of the badge for the first record sQuery returns, on the printer of settings (the default printer when Nothing).</summary>
        Public Sub ToPrinter(ByVal sProvider As String, ByVal sConnString As String, ByVal sQuery As String, Optional ByVal settings As PageSettings = Nothing)
            Dim sErr As String = ""
            Dim dt As DataTable = New Ralvaria.Utilities.cDb(sConnString, sProvider).GetDataTableBySQL(sQuery, Nothing, Nothing, sErr)
            ' A query that fails or returns no rows throws rather than printing a blank badge.
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Throw New InvalidOperationException("No badge data: " & sErr)
            Using doc As New PrintDocument()
                If settings IsNot Nothing Then
                    doc.PrinterSettings = settings.PrinterSettings
                    doc.DefaultPageSettings = settings
                End If
                ' Only the first row is printed, and the bitmap is drawn at no less than 300 dpi.
                Dim bmp As Bitmap = ToBitmap(New DataRowSelect(dt.Rows(0)), True, Math.Max(doc.DefaultPageSettings.PrinterResolution.X, 300))
                ' Pixels divided by the bitmap's dpi and multiplied by 100 give hundredths of an
                ' inch, the default unit of print page graphics, so the badge prints at its layout
                ' size.
                AddHandler doc.PrintPage, Sub(o, e) e.Graphics.DrawImage(bmp, 0, 0, bmp.Width * 100.0F / bmp.HorizontalResolution, bmp.Height * 100.0F / bmp.VerticalResolution)
                doc.Print()
                bmp.Dispose()
            End Using
        End Sub
    End Class

    Public Module Helpers
        ''' <summary>Sizes cpBorder to the largest rectangle of the badge's shape that fits pnlArea, centred in it.</summary>
        Public Sub SizeImageToArea(ByVal dv As DrawingViewer, ByVal pnlArea As Control, ByVal cpBorder As Control)
            ' Nothing is resized until a badge has been drawn, since the size comes from the last
            ' ToBitmap.
            If dv.GetBadgeWidth() = 0 OrElse dv.GetBadgeHeight() = 0 Then Exit Sub
            ' A 400x300 panel and a 338x213 badge give f = min(1.18, 1.41) ≈ 1.18, so the border
            ' becomes 400x252 with a top offset of 24.
            Dim f As Double = Math.Min(pnlArea.ClientSize.Width / dv.GetBadgeWidth(), pnlArea.ClientSize.Height / dv.GetBadgeHeight())
            Dim w As Integer = CInt(dv.GetBadgeWidth() * f), h As Integer = CInt(dv.GetBadgeHeight() * f)
            cpBorder.Bounds = New Rectangle((pnlArea.ClientSize.Width - w) \ 2, (pnlArea.ClientSize.Height - h) \ 2, w, h)
        End Sub
    End Module
End Namespace
