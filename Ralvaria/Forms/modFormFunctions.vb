Imports System.IO
Imports System.Text

Namespace Forms
    Public Module modFormFunctions

        ''' <summary>Writes the visible columns of dgv to sFile as CSV: a header line, then one line per row.</summary>
        Public Sub ExportGridDataToCSV(ByVal sFile As String, ByVal dgv As DataGridView)
            Dim lstCols = dgv.Columns.Cast(Of DataGridViewColumn)().Where(Function(c) c.Visible).OrderBy(Function(c) c.DisplayIndex).ToList()
            Dim Quote = Function(o As Object) As String
                            Dim s As String = If(o Is Nothing OrElse IsDBNull(o), "", o.ToString())
                            If s.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then s = """" & s.Replace("""", """""") & """"
                            Return s
                        End Function
            Dim sb As New StringBuilder()
            sb.AppendLine(String.Join(",", lstCols.Select(Function(c) Quote(c.HeaderText))))
            For Each row As DataGridViewRow In dgv.Rows
                If row.IsNewRow Then Continue For
                sb.AppendLine(String.Join(",", lstCols.Select(Function(c) Quote(row.Cells(c.Index).FormattedValue))))
            Next
            File.WriteAllText(sFile, sb.ToString())
        End Sub

        ''' <summary>Adds an ItemWithID per row of sSQL, whose first column is the ID and second the text.</summary>
        Public Sub FillComboOrListFromDbCmd(ByVal cbo As Object, ByVal sSQL As String, Optional ByVal conn As Common.DbConnection = Nothing)
            Dim sErr As String = ""
            Dim dt As DataTable = DatabaseSync.modDatabase.GetDataTableBySQL(sSQL, conn, Nothing, sErr)
            If dt Is Nothing Then Exit Sub
            For Each dr As DataRow In dt.Rows
                cbo.Items.Add(New ItemWithID(If(IsDBNull(dr(1)), "", dr(1).ToString()), dr(0)))
            Next
        End Sub

        ''' <summary>Shows sMsg in ctl and flashes its background in clr (light yellow when not given) for iMilliseconds.</summary>
        Public Sub FlashResult(ByVal sMsg As String, ByVal ctl As Control, Optional ByVal clr As Color = Nothing, Optional ByVal iMilliseconds As Integer = 500)
            Dim cOriginal As Color = ctl.BackColor
            ctl.Text = sMsg
            ctl.BackColor = If(clr.IsEmpty, Color.LightYellow, clr)
            ctl.Refresh()
            Dim tmr As New Timer With {.Interval = Math.Max(1, iMilliseconds)}
            AddHandler tmr.Tick, Sub()
                                     tmr.Dispose()
                                     ctl.BackColor = cOriginal
                                 End Sub
            tmr.Start()
        End Sub

        Public Sub SetFocusToTextBox(ByVal txt As TextBox)
            txt.Focus()
            txt.SelectAll()
        End Sub

        ''' <summary>Index of the first item whose text is sName, -1 when none.</summary>
        Public Function GetListIndexFromName(ByVal lst As ListBox, ByVal sName As String) As Integer
            For i As Integer = 0 To lst.Items.Count - 1
                If lst.GetItemText(lst.Items(i)) = sName Then Return i
            Next
            Return -1
        End Function

        ''' <summary>True when the form's title bar area lies on the working area of some screen.</summary>
        Public Function IsOnScreen(ByVal frm As Form) As Boolean
            Dim rcTitle As New Rectangle(frm.Left, frm.Top, Math.Max(frm.Width, 1), Math.Min(Math.Max(frm.Height, 1), SystemInformation.CaptionHeight + 8))
            Return Screen.AllScreens.Any(Function(s) s.WorkingArea.IntersectsWith(rcTitle))
        End Function
    End Module

    ''' <summary>Gives the focused input control a highlight colour and gives it back its own colour when focus leaves.</summary>
    Public Module modHighlight
        Private ReadOnly m_dicOriginal As New Dictionary(Of Control, Color)
        Private ReadOnly m_cHighlight As Color = Color.FromArgb(255, 255, 200)

        ''' <summary>Highlights ctl; False when it already is.</summary>
        Public Function addHighlightGradient(ByVal ctl As Control) As Boolean
            If m_dicOriginal.ContainsKey(ctl) Then Return False
            m_dicOriginal(ctl) = ctl.BackColor
            ctl.BackColor = m_cHighlight
            Return True
        End Function

        Public Sub removeHighlightGradient(ByVal ctl As Control)
            Dim c As Color
            If m_dicOriginal.TryGetValue(ctl, c) Then
                ctl.BackColor = c
                m_dicOriginal.Remove(ctl)
            End If
        End Sub

        ''' <summary>Clears the highlight of every control that no longer has the focus.</summary>
        Public Sub resetFlag()
            For Each ctl As Control In m_dicOriginal.Keys.Where(Function(c) Not c.Focused).ToList()
                removeHighlightGradient(ctl)
            Next
        End Sub
    End Module

    Public Class cMeasureString
        ''' <summary>Size of sText in the default control font, wrapped to rBounds' width unless bSingleLine.</summary>
        Public Shared Function MeasureString(ByVal g As Graphics, ByVal sText As String, ByVal rBounds As Rectangle, ByVal bSingleLine As Boolean) As Size
            Dim sz As SizeF = If(bSingleLine, g.MeasureString(sText, Control.DefaultFont), g.MeasureString(sText, Control.DefaultFont, rBounds.Width))
            Return New Size(CInt(Math.Ceiling(sz.Width)), CInt(Math.Ceiling(sz.Height)))
        End Function
    End Class
End Namespace
