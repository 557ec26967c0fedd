' Previews the single value a limiting SQL query yields and converts picture-import settings
' between form controls and one text field. PreviewLimitingSQL picks one of three query/default
' pairs, reads the selected startup import row for connection details, opens a connection and
' hands both to cStartupImportData.BuildLimitingSQLOutput. GetSQLFieldTextFromPictureFormData
' writes each required picture field as "{name=value}" text. The other two methods parse such text
' through cStartupImportData.GetPictureImportInfoFromSQLFieldText, either returning the dictionary
' or filling matching controls.
Imports System.Data.Common
Imports Ralvaria.Utilities
Partial Public Class frmImportExportData
    Inherits Ralvaria.Forms.frmRTLBase

    Private Sub PreviewLimitingSQL(iQuery As Integer)
        Dim timer As Stopwatch = New Stopwatch()
        timer.Start()
        Dim dRow As DataRow
        Dim dtResults As DataTable = Nothing
        Dim sError As String = ""
        Dim sLimitingSQL = ""
        Dim sLimitingSQLReplacementDefault = ""
        ' Any iQuery other than 1, 2 or 3 leaves both strings empty, and the empty query is still
        ' passed on below.
        If (iQuery = 1) Then
            sLimitingSQL = rtbLimitingSelect.Text
            sLimitingSQLReplacementDefault = txtLimitingSQLReplacementDefault.Text
        ElseIf (iQuery = 2) Then
            sLimitingSQL = rtbLimitingSelect2.Text
            sLimitingSQLReplacementDefault = txtLimitingSQLReplacementDefault2.Text
        ElseIf (iQuery = 3) Then
            sLimitingSQL = rtbLimitingSelect3.Text
            sLimitingSQLReplacementDefault = txtLimitingSQLReplacementDefault3.Text
        End If

        'I need the params for the query...
        Dim sSQL = "SELECT * from startup_import_databases WHERE id=" & m_iSelectedStartupID
        Dim sQueryError As String = ""
        ' Only the first returned row is used for the connection type and string.
        Dim drs As DataRowCollection = GetDataRowsBySQL(sSQL, Nothing, Nothing, sQueryError, -1)
        If drs.Count = 0 Then
            MsgBox("Somehow don't have a default import")
            Exit Sub
        End If
        Dim conn As DbConnection = Nothing
        ' When importing pictures neither branch creates a connection, so conn stays Nothing and
        ' the check below ends the preview. Export uses the startup row's connection; otherwise
        ' the application's g_sConn is used.
        If chkTableIsExport.Checked Then
            If Not chkImportingPictures.Checked Then conn = cStartupImportData.CreateConnection(CStr(drs(0)("connection_type")), CStr(drs(0)("connection_string")))
        Else
            If Not chkImportingPictures.Checked Then conn = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
        End If
        If conn Is Nothing Then
            MsgBox("Cannot perform limiting sql on picture import")
            Exit Sub
        End If
        Dim sReplacementParam As String = cStartupImportData.BuildLimitingSQLOutput(sLimitingSQL, sLimitingSQLReplacementDefault, conn, Nothing, sError)

        ' Nothing with an error message is a failure. An empty result clears the grid silently.
        ' Any other value is shown as a one-row, one-column "Value" table.
        If (sReplacementParam Is Nothing) AndAlso Not (String.IsNullOrEmpty(sError)) Then
            dgvSourceData.DataSource = Nothing
            MsgBox(sError)
        ElseIf String.IsNullOrEmpty(sReplacementParam) Then
            dgvSourceData.DataSource = Nothing

        Else
            dtResults = New DataTable()
            dtResults.Columns.Add("Value", GetType(String))
            dRow = dtResults.NewRow()
            dRow.Item(0) = sReplacementParam
            dtResults.Rows.Add(dRow)
            dgvSourceData.DataSource = dtResults
        End If
        ' The duration is appended, so it follows whatever lblRowsReturned already shows. It
        ' covers everything since entry, including the startup lookup; 1234 ms shows as "1.234
        ' sec".
        lblRowsReturned.Text &= vbCrLf & "Duration " & Format(timer.ElapsedMilliseconds / 1000, "0.000 sec")
    End Sub
    Private Sub MenuStrip1_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles MenuStrip1.ItemClicked

    End Sub

    Public Function GetPictureImportInfoFromPictureFormData(ByRef controls As Control.ControlCollection, ByRef sErr As String) As Dictionary(Of String, String)
        sErr = ""
        Dim sPictureInfo As String = GetSQLFieldTextFromPictureFormData(controls)
        Return cStartupImportData.GetPictureImportInfoFromSQLFieldText(sPictureInfo, sErr)
    End Function
    Public Sub GetPictureFormDatafromSQLFieldText(sPictureImportInfo As String, ByRef controls As Control.ControlCollection, ByRef sErr As String)
        sErr = ""
        Dim dictPictureImportInfo As Dictionary(Of String, String) = cStartupImportData.GetPictureImportInfoFromSQLFieldText(sPictureImportInfo, sErr)
        ' Each required field name is searched through nested controls. A name matching no control
        ' or several controls is skipped. Indexing the dictionary raises KeyNotFoundException if
        ' the parsed text lacks that name.
        For Each field In S_PICTURE_IMPORT_REQUIRED_FIELDS
            Dim ctrls() = controls.Find(field, True)
            If ctrls IsNot Nothing AndAlso ctrls.Length = 1 Then
                Dim ctrl = ctrls(0)
                If TypeOf (ctrl) Is CheckBox Then
                    ' Val turns the stored text into a number, so "1" checks the box while "0" or
                    ' non-numeric text unchecks it.
                    DirectCast(ctrl, CheckBox).Checked = Val(If(dictPictureImportInfo(ctrl.Name), "")) <> 0
                ElseIf TypeOf (ctrl) Is TextBox Then
                    DirectCast(ctrl, TextBox).Text = dictPictureImportInfo(ctrl.Name)
                ElseIf TypeOf (ctrl) Is RichTextBox Then
                    DirectCast(ctrl, RichTextBox).Text = dictPictureImportInfo(ctrl.Name)
                End If
            End If
        Next
    End Sub
    Public Shared Function GetSQLFieldTextFromPictureFormData(ByRef controls As Control.ControlCollection) As String
        Dim sPictureInfo As String = ""
        For Each field In S_PICTURE_IMPORT_REQUIRED_FIELDS
            Dim ctrls() = controls.Find(field, True)
            If ctrls IsNot Nothing AndAlso ctrls.Length = 1 Then
                Dim ctrl = ctrls(0)
                If TypeOf (ctrl) Is CheckBox Then
                    Dim bValue As Boolean = DirectCast(ctrl, CheckBox).Checked
                    ' Every pair gets a leading comma, e.g. ",{chkA=1}", and a checkbox is stored
                    ' as 1 or 0.
                    sPictureInfo += "," & "{" & ctrl.Name & "=" & IIf(bValue, "1", "0") & "}"
                ElseIf TypeOf (ctrl) Is RichTextBox Then
                    Dim sValue As String = DirectCast(ctrl, RichTextBox).Text
                    sPictureInfo &= "," & "{" & ctrl.Name & "=" & sValue & "}"
                ElseIf TypeOf (ctrl) Is TextBox Then
                    Dim sValue As String = DirectCast(ctrl, TextBox).Text
                    sPictureInfo &= "," & "{" & ctrl.Name & "=" & sValue & "}"
                End If
            End If
        Next
        ' Substring(1) drops the first pair's comma, so ",{a=1},{b=x}" becomes "PICTURE IMPORT
        ' PARAMETERS: {a=1},{b=x}".
        sPictureInfo = "PICTURE IMPORT PARAMETERS: " & sPictureInfo.Substring(1)
        Return sPictureInfo
    End Function
    Private Sub GroupBox10_Enter(sender As Object, e As EventArgs) Handles GroupBox10.Enter

    End Sub

    Public Delegate Sub UpdateLogDelegate(ByVal s As String) 'Why cant we just pass a generic invoke....
    Public Delegate Sub SetDataGridViewDataSourceDelegate(ByRef dgv As DataGridView, ByRef data As Object)


End Class
