' Shows a modal preview of one badge and prints it. A caller sets the badge id through
' ShowfrmBadge. On load, the form finds the badge layout XML through the badge's user and profile,
' parses it into a DrawingViewer, and renders one side of the badge into the picture box using the
' badge's data row. The flip button, the two print buttons and the debug bitmap print all reuse
' that parsed viewer and the stored query string. Printing can use the page settings stored for
' the printer chosen in the combo box.
Imports XPressBadge.Controls
Imports XPressBadge.VM
Imports Ralvaria.Utilities
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Forms

''' <summary>
''' Used to display a badge for printing
''' </summary>
Public Class frmBadge

    ''' <summary>
    ''' Sets the id on the default form instance before ShowDialog, because the Load handler reads
    ''' m_iBadgeId to find the layout and data row.
    ''' </summary>
    Public Shared Sub ShowfrmBadge(ByVal iBadgeId As Integer)
        My.Forms.frmBadge.m_iBadgeId = iBadgeId
        My.Forms.frmBadge.ShowDialog()
    End Sub

    ''' <summary>
    ''' Stays -1 unless ShowfrmBadge sets it, and every data lookup and print path checks for a
    ''' value above zero.
    ''' </summary>
    Dim m_iBadgeId As Integer = -1

    Dim m_dv As XPressBadge.Controls.DrawingViewer

    Dim m_pImage As Bitmap = Nothing

    Dim m_bShowFront As Boolean = True

    Dim m_sXMLBadgeData As String = ""
    ''' <summary>
    ''' Holds the layout's own data query, and it stays empty when the layout has none, so callers
    ''' fall back to SQL_DefaultBadgePrintingQuery.
    ''' </summary>
    Dim m_sQueryString As String = ""

    Private m_bLoading As Boolean = False

    ''' <summary>
    ''' Releases the viewer's badge on close, and any error from that is swallowed so closing always
    ''' goes on.
    ''' </summary>
    Private Sub frmBadge_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            If Not m_dv Is Nothing Then
                m_dv.ClearBadge()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Function IsValidWiegandIdNumString(ByVal sInput As String) As Boolean
        IsValidWiegandIdNumString = False
        Try
            ' Accepts only digit strings, and the CLng call then throws for a value too large for
            ' a Long, which the Catch turns into False; for example "123" gives 123 <= 123 and
            ' returns True.
            If modByteFunctions.ValidateString(sInput, "0-9") Then    'pure id number, digits only
                If CLng(sInput) <= CDbl(sInput) Then
                    IsValidWiegandIdNumString = True
                End If
            End If
        Catch ex As Exception

        End Try
    End Function

    Private bmpToPrint As Bitmap = Nothing
    Private gToPrint As Graphics = Nothing
    Private m_mf As Imaging.Metafile = Nothing

    Private Sub frmBadge_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim sErr As String
        m_bLoading = True
        ' The direct bitmap print button is shown only when debug badge printing is switched on.
        If g_bDebugBadgePrinting Then
            btnPrintBitmap.Visible = True
        End If
        cboBadgeprinters.Items.Clear()
        ' Lists only printers that are not soft-deleted, sorted by name, and each item keeps its
        ' whole DataRow so the serialized settings can be read when printing.
        Dim sSql = "SELECT * from badge_printers where deleted_at IS NULL order by name ASC"
        Dim drs = GetDataRowsBySQL(sSql, Nothing, Nothing, "", -1)
        If Not drs Is Nothing Then
            For Each dr As DataRow In drs
                cboBadgeprinters.Items.Add(New ItemWithIDAndDataRow(NullToString(dr("name"), ""), NullToInteger(dr("id"), -1), dr))
            Next
        End If
        If cboBadgeprinters.Items.Count > 0 Then
            ' Picks the first printer by default, so a print to the stored printer has a selection
            ' whenever any printer exists.
            cboBadgeprinters.SelectedIndex = 0
        End If
        btnPrintBadge.Text = "Print with Dialog"
        cboBadgeprinters.Show()
        lblBadgePrinter.Show()
        btnPrintToPrinter.Show()

        sErr = ""

        Try
            m_dv = New DrawingViewer
            m_dv.InitializeComponent()
        Catch ex As Exception
            ' Loading goes on after this message, and a viewer left as Nothing then makes
            ' LoadBadge fail inside its own Try.
            MsgBox("Failed to initialize drawing viewer: " & ex.Message)
        End Try


        Dim bOK As Boolean = False

        ' The LEFT JOINs make a badge with no user, profile or layout still return a row, but with
        ' a null badge_data, which becomes "" and counts as not found below.
        Dim dt = GetDataTableBySQL("SELECT bl.badge_data,bl.query_string FROM badges b LEFT JOIN users u on u.id = b.user_id LEFT JOIN user_profiles up ON up.id = u.user_profile_id LEFT JOIN badge_layouts bl ON bl.id = up.badge_layout_id WHERE b.id = " & CType(m_iBadgeId, String), Nothing, Nothing, sErr)

        If Not dt Is Nothing Then
            If dt.Rows.Count > 0 Then
                m_sXMLBadgeData = NullToString(dt.Rows(0)("badge_data"), "")
                m_sQueryString = NullToString(dt.Rows(0)("query_string"), "")
                If String.IsNullOrEmpty(m_sXMLBadgeData) = False Then
                    bOK = True
                    LoadBadge(m_sXMLBadgeData)
                End If
            End If
        End If

        ' Closes the form when no layout XML was found, including the case where m_iBadgeId is
        ' still -1.
        If Not bOK Then
            MsgBox("No badge layout found for this user's profile.  Please configure the badge layout for this person's profile.")
            Me.Close()
            Exit Sub
        End If
    End Sub

    Private Sub btnFlip_Click(sender As Object, e As EventArgs) Handles btnFlip.Click
        ' Toggles the side and its icon, then parses and renders again, because LoadBadge draws
        ' only the side that m_bShowFront names.
        If m_bShowFront Then
            m_bShowFront = False
            btnFlip.Image = My.Resources.FrontBackIconSmallerBack
        Else
            m_bShowFront = True
            btnFlip.Image = My.Resources.FrontBackIconSmaller
        End If
        If Not String.IsNullOrEmpty(m_sXMLBadgeData) Then
            LoadBadge(m_sXMLBadgeData)
        End If

    End Sub


    Private Sub btnPrintBadge_Click(sender As Object, e As EventArgs) Handles btnPrintBadge.Click
        PrintTheBadge(False)
    End Sub

    Private Sub btnPrintToPrinter_Click(sender As Object, e As EventArgs) Handles btnPrintToPrinter.Click
        PrintTheBadge(True)
    End Sub

    Private Sub PrintTheBadge(ByVal bBMP As Boolean)
        Dim sErr As String = ""     'error message
        Dim bOK As Boolean = True   'ok flag

        Try

            ' True means printing with the page settings stored for the chosen printer, and False
            ' calls ToPrinter with no page settings.
            If bBMP Then
                Dim pageSettgins As System.Drawing.Printing.PageSettings = Nothing

                If cboBadgeprinters.SelectedItem IsNot Nothing Then
                    Dim sSerialized = NullToString(CType(cboBadgeprinters.SelectedItem, ItemWithIDAndDataRow).DRData("serialized_printerinfo"), "")
                    If Not String.IsNullOrEmpty(sSerialized) Then
                        pageSettgins = DeSerializePrinterSettings(Of System.Drawing.Printing.PageSettings)(sSerialized)
                    End If
                End If

                ' A missing selection, an empty stored value and a failed deserialize all end here
                ' before anything is rendered.
                If pageSettgins Is Nothing Then
                    MsgBox("Error Deserializing Printer Settings. Print Failed.")
                    Exit Sub
                End If

                m_dv.ToBitmap(True, g_Settings.BadgePrintResolution)

                Dim sType = cDb.GetDbConnNameType(g_iConnType)

                If m_iBadgeId > 0 Then
                    Dim sSQL As String = ""
                    If m_sQueryString = "" Then
                        sSQL = SQL_DefaultBadgePrintingQuery()
                    Else
                        sSQL = m_sQueryString
                    End If
                    ' Puts the id into the SQL as text, so badge 42 turns every "@badge_id" into
                    ' "42"; GetDataRowFromBadge passes the id as a parameter instead.
                    sSQL = sSQL.Replace("@badge_id", m_iBadgeId)
                    m_dv.ToPrinter(sType, g_sConn, sSQL, pageSettgins)
                Else
                    sErr = "No Badge ID Specified"
                    Exit Sub
                End If


            Else
                m_dv.ToBitmap(True, g_Settings.BadgePrintResolution)

                Dim sType = cDb.GetDbConnNameType(g_iConnType)

                If m_iBadgeId > 0 Then
                    Dim sSQL As String = ""
                    If m_sQueryString = "" Then
                        sSQL = SQL_DefaultBadgePrintingQuery()
                    Else
                        sSQL = m_sQueryString
                    End If
                    sSQL = sSQL.Replace("@badge_id", m_iBadgeId)
                    m_dv.ToPrinter(sType, g_sConn, sSQL)
                Else
                    sErr = "No Badge ID Specified"
                    Exit Sub
                End If
            End If

        Catch ex As Exception
            ' Any exception from rendering or printing is reported through the message box below.
            sErr = ex.Message
            bOK = False
        End Try

        If Not bOK Then
            MsgBox(sErr)
        End If
    End Sub

    Private Sub PrintBMP()
        Dim target_row As XPressBadge.VM.DataRowSelect = Nothing
        Dim sErr As String = ""

        If m_iBadgeId > 0 Then
            target_row = GetDataRowFromBadge(m_iBadgeId, sErr)
        End If
        ' Renders the side now shown for the badge's first data row, and target_row stays Nothing
        ' when there is no valid id.
        Dim bmp As System.Drawing.Bitmap = m_dv.ToBitmap(target_row, m_bShowFront, g_Settings.BadgePrintResolution)

        Dim pageSettgins As System.Drawing.Printing.PageSettings = Nothing

        If cboBadgeprinters.SelectedItem IsNot Nothing Then
            Dim sSerialized = NullToString(CType(cboBadgeprinters.SelectedItem, ItemWithIDAndDataRow).DRData("serialized_printerinfo"), "")
            If Not String.IsNullOrEmpty(sSerialized) Then
                pageSettgins = DeSerializePrinterSettings(Of System.Drawing.Printing.PageSettings)(sSerialized)
            End If
        End If

        If pageSettgins Is Nothing Then
            ' The new bitmap is disposed on this failure path because it has not yet been handed
            ' to bmpToPrint.
            If bmp IsNot Nothing Then
                bmp.Dispose()
            End If
            MsgBox("Error Deserializing Printer Settings. Print Failed.")
            Exit Sub
        End If


        'if we got this far it must be ok
        If bmpToPrint IsNot Nothing Then
            bmpToPrint.Dispose()
        End If
        bmpToPrint = bmp

        Dim printDoc As New Drawing.Printing.PrintDocument()

        AddHandler printDoc.PrintPage, AddressOf PrintThisPage
        ' Both the printer and the page setup come from the deserialized settings of the selected
        ' printer.
        printDoc.PrinterSettings = pageSettgins.PrinterSettings
        printDoc.DefaultPageSettings = pageSettgins
        printDoc.Print()
        printDoc.Dispose()


    End Sub

    Private Sub PrintThisPage(o As Object, e As Drawing.Printing.PrintPageEventArgs)
        ' Draws the bitmap at the top-left corner of the page's graphics, and the PrintPage
        ' handler does no scaling.
        e.Graphics.DrawImage(bmpToPrint, New PointF(0, 0))
    End Sub

    Private Sub PrintThisGraphic(o As Object, e As Drawing.Printing.PrintPageEventArgs)
        e.Graphics.DrawImage(m_mf, New PointF(0, 0))
    End Sub

    Private Function GetDataRowFromBadge(ByVal badge_id As Integer, ByRef sErr As String) As XPressBadge.VM.DataRowSelect

        ' first build the default sql

        Dim sSQL As String = ""
        If m_sQueryString = "" Then
            sSQL = SQL_DefaultBadgePrintingQuery()
        Else
            sSQL = m_sQueryString
        End If

        Dim params As New List(Of System.Data.Common.DbParameter)
        ' Binds the id as a "badge_id" parameter for either the default query or the layout's own
        ' query.
        params.Add(NewDbParameter("badge_id", DbType.Int32, badge_id, -1))

        Dim dt As DataTable = GetDataTableBySQL(sSQL, params, Nothing, Nothing, sErr)

        Dim target_row As XPressBadge.VM.DataRowSelect = Nothing

        Dim vDataTable = New XPressBadge.VM.DataTableSelect(dt)
        ' Only the first row is used, and the method returns Nothing when the query gives no rows.
        If Not vDataTable Is Nothing AndAlso vDataTable.Rows.Count > 0 Then
            target_row = vDataTable.Rows(0)
        End If
        Return target_row
    End Function

    Private Sub LoadBadge(ByVal sBadgeData As Object)
        Dim sErr As String = ""

        If sBadgeData <> "" Then
            Try
                ' Parses the layout XML into the viewer, and a failure here closes the form.
                If m_dv.Parse(sBadgeData, sErr, "XPressEntry") Then
                    Dim target_row As XPressBadge.VM.DataRowSelect = Nothing

                    If m_iBadgeId > 0 Then
                        target_row = GetDataRowFromBadge(m_iBadgeId, sErr)
                    End If

                    If Not target_row Is Nothing Then
                        Dim bmp As System.Drawing.Bitmap = m_dv.ToBitmap(target_row, m_bShowFront, g_Settings.BadgePrintResolution)
                        ' The old preview image is disposed before the new bitmap takes its place,
                        ' so flipping does not keep earlier bitmaps alive.
                        If (pb.Image IsNot Nothing) Then
                            pb.Image.Dispose()
                            pb.Image = Nothing
                        End If
                        pb.Image = bmp
                        pb.Size = New Size(m_dv.GetBadgeWidth(), m_dv.GetBadgeHeight())
                        ' Fits the form around the badge, so a 640x400 badge with a 30-pixel
                        ' button gives a 680x490 form.
                        Me.Size = New Size(pb.Width + 40, pb.Height + 60 + btnPrintBadge.Height)
                    Else
                        ' With no data row the badge cannot be filled in, so the form closes
                        ' instead of showing an empty template.
                        MsgBox("Failed to get user info" + vbCrLf + "Exiting form.")
                        Me.Close()
                        Exit Sub
                    End If
                Else
                    MsgBox("Failed to open badge info" + vbCrLf + "Exiting form.")
                    Me.Close()
                    Exit Sub
                End If
            Catch ex As Exception
                MsgBox("Error to open badge: " + ex.Message)
            End Try
        End If
    End Sub

    Private Sub btnPrintBitmap_Click(sender As Object, e As EventArgs) Handles btnPrintBitmap.Click
        PrintBMP()
    End Sub
End Class
