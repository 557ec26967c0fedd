' Builds a simple reports window on any IXPressReports, whether the local engine or a remote
' client. It lists the visible reports, optionally limited to given IDs and labelled with their
' section names. Choosing a report fills a grid with its default filter values. Generate sends the
' edited values to GenerateReport with a temp-folder PDF path, and the PDF is opened when done.
' The window is modeless, so the function returns as soon as it appears, and the handlers run
' later against the lists captured here.
Imports System.IO

Namespace Global.XPressReports
    Public Module modXPressReports

        ''' <summary>
        ''' Opens the reports window: the visible reports (only the IDs in the ";" separated sEnabledReports, or all when
        ''' it is empty), the chosen report's filters to fill in, and Generate, which makes the PDF and opens it.
        ''' False with sErr when the reports cannot be listed.
        ''' </summary>
        Public Function ShowXPressReports(xpr As IXPressReports, sEnabledReports As String, sCulture As String, ByRef sErr As String) As Boolean
            If xpr Is Nothing Then sErr = "XPressReports is not running" : Return False
            Dim lstReports = xpr.GetVisibleReports(False, "", sErr)
            If lstReports Is Nothing Then Return False
            ' Sections serve only as labels; if they can't be read, the reports are still shown,
            ' each under "N/A".
            Dim lstSections = If(xpr.GetVisibleSections(True, sErr), New List(Of XPRReportSection))
            If Not String.IsNullOrEmpty(sEnabledReports) Then
                Dim asIDs = sEnabledReports.Split(";"c)
                ' IDs match as exact strings, e.g. "3;7" keeps reports 3 and 7, while "3; 7" keeps
                ' only 3.
                lstReports = lstReports.Where(Function(r) asIDs.Contains(CStr(r.id))).ToList()
            End If

            Dim frm As New Ralvaria.Forms.frmRTLBase With {.Text = "XPressReports", .Size = New Size(700, 450), .StartPosition = FormStartPosition.CenterParent}
            Dim lst As New ListBox With {.Dock = DockStyle.Left, .Width = 300}
            Dim dgv As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
            dgv.Columns.Add("name", "Filter")
            dgv.Columns.Add("value", "Value")
            dgv.Columns(0).ReadOnly = True
            Dim btn As New Button With {.Text = "Generate", .Dock = DockStyle.Bottom, .Enabled = False}
            For Each r In lstReports
                ' A report whose section is hidden or missing, including a parent id of -1, is
                ' labelled "N/A".
                Dim sSection = lstSections.Where(Function(s) s.id = r.parent_section_id).Select(Function(s) s.name).DefaultIfEmpty("N/A").First()
                ' The item keeps the report's index in lstReports, not its id; both handlers below
                ' use that index to find the report.
                lst.Items.Add(New Ralvaria.Forms.ItemWithID(sSection & " - " & r.name, lstReports.IndexOf(r)))
            Next
            AddHandler lst.SelectedIndexChanged, Sub()
                                                    dgv.Rows.Clear()
                                                    Dim item = TryCast(lst.SelectedItem, Ralvaria.Forms.ItemWithID)
                                                    ' Generate is enabled only while a report is
                                                    ' selected, which the Click handler relies on.
                                                    btn.Enabled = item IsNot Nothing
                                                    If item Is Nothing Then Exit Sub
                                                    ' Each selection reloads the defaults, so values
                                                    ' edited for one report are lost on switching to
                                                    ' another.
                                                    For Each f In lstReports(CInt(item.ID)).BuildDefaultReportValues().lstFilterDatas
                                                        dgv.Rows.Add(f.name, f.sValue)
                                                    Next
                                                End Sub
            AddHandler btn.Click, Sub()
                                      Dim ri = lstReports(CInt(DirectCast(lst.SelectedItem, Ralvaria.Forms.ItemWithID).ID))
                                      Dim values As New XPRReportValues()
                                      For Each row As DataGridViewRow In dgv.Rows
                                          ' Rows match the filters one to one, since users can't
                                          ' add rows and the name column is read-only; an empty
                                          ' value cell becomes "".
                                          values.lstFilterDatas.Add(New XPRReportFilterValue With {.name = CStr(row.Cells(0).Value), .sValue = If(row.Cells(1).Value, "").ToString()})
                                      Next
                                      ' The name comes from the engine, so its time is the
                                      ' engine's clock.
                                      Dim sFile = Path.Combine(Path.GetTempPath(), xpr.BuildDefaultReportName(ri.name) & ".pdf")
                                      Dim bData As Byte() = Nothing, sGenErr As String = ""
                                      Try
                                          ' Given a path, GenerateReport writes and opens the PDF.
                                          ' Exceptions, such as a file that can't be written, are
                                          ' shown together with the path.
                                          If Not xpr.GenerateReport(ri, values, GenerationModes.PDF, bData, sFile, True, sGenErr) Then MsgBox(sGenErr, MsgBoxStyle.Exclamation, frm.Text)
                                      Catch ex As Exception
                                          MsgBox(ex.Message & vbCrLf & sFile, MsgBoxStyle.Exclamation, frm.Text)
                                      End Try
                                  End Sub
            ' Docking lays controls out in reverse order of adding, so the grid, added first,
            ' fills only the space the bottom button and the left list leave.
            frm.Controls.Add(dgv)
            frm.Controls.Add(lst)
            frm.Controls.Add(btn)
            frm.ApplyRTL()
            frm.Show()
            Return True
        End Function
    End Module
End Namespace
