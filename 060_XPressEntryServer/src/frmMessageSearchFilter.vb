' Runs a modal dialog that filters stored messages by acknowledged and server-generated flags, by
' selected doors, users and readers, by a from/to time range and by free search text.
' ShowMessageSearchFilterForm passes in the caller's dictionary, and Load fills the lists from the
' database before ReadInParameters restores the controls from that dictionary. On OK,
' BuildSearchFilterString rebuilds the dictionary from the controls and adds a "WhereClause" entry
' that joins conditions on the [m] alias with AND. The caller's reference is replaced only when
' the result is not Cancel, and each key name must match between the Fill and Read helpers for a
' filter to round-trip.
Imports Ralvaria.Forms
Imports Ralvaria.DatabaseSync

Public Class frmMessageSearchFilter
    Inherits frmRTLBase

    ''' <summary>
    ''' Holds the filter values under fixed key names, plus "WhereClause" after OK; it is Nothing
    ''' after Cancel.
    ''' </summary>
    Private m_dicSearchFilterParams As Dictionary(Of String, String) = Nothing
    Private Sub frmMessageSearchFilter_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ApplyRTL()

        ' Opens the connection in g_sConn before the three list fills below read from it.
        modDatabase.NewDBConnection(modDatabase.g_sConn, modDatabase.DB_TYPES.UNSPECIFIED)
        modDatabase.FillComboBoxFromDB(lstUserIDs, "select id," & modDatabase.GetSQLForFullName() & " as name from users", modDatabase.g_sConn, "id", "name", "DO_NOT_INCLUDE", "DO_NOT_INCLUDE", "", False, True, False, "") 'Dont want doubles
        modDatabase.FillComboBoxFromDB(lstDoorIDs, "select id,name from doors", modDatabase.g_sConn, "id", "name", "DO_NOT_INCLUDE", "DO_NOT_INCLUDE", "", False, True, False, "") 'Dont want doubles
        modDatabase.FillComboBoxFromDB(lstReaderIDs, "select id,name from readers", modDatabase.g_sConn, "id", "name", "DO_NOT_INCLUDE", "DO_NOT_INCLUDE", "", False, True, False, "") 'Dont want doubles

        ' A caller may pass Nothing, so start empty; otherwise the ContainsKey calls in the Fill
        ' helpers would fail.
        If m_dicSearchFilterParams Is Nothing Then
            m_dicSearchFilterParams = New Dictionary(Of String, String)
        End If

        'Read In Existing Filter Parameters From List
        ReadInParameters()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click

        ' The dictionary must be rebuilt before DialogResult is set, because setting it closes the
        ' modal form and ShowMessageSearchFilterForm then reads m_dicSearchFilterParams.
        BuildSearchFilterString()
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click

        ' The caller's dictionary stays untouched, since ShowMessageSearchFilterForm skips the
        ' copy-back on Cancel.
        m_dicSearchFilterParams = Nothing
        Me.DialogResult = DialogResult.Cancel
    End Sub

    Private Sub btnClear_Click(sender As Object, e As EventArgs) Handles btnClear.Click

        ' Resets every control through the same path as Load: checkboxes become indeterminate,
        ' lists are deselected, date pickers are unchecked and the text is emptied. The dialog
        ' stays open.
        m_dicSearchFilterParams = New Dictionary(Of String, String)
        Me.ReadInParameters()
    End Sub

    Private Sub FillListFromDbCmd(ByRef lst As ListBox, ByRef sSQL As String, Optional conn As System.Data.Common.DbConnection = Nothing)
        Dim dt As DataTable = modDatabase.GetDataTableBySQL(sSQL, conn, Nothing, "")
        Try
            lst.Visible = False
            lst.BeginUpdate()
            lst.Items.Clear()
            Dim listItem As ItemWithID = Nothing
            For Each row As DataRow In dt.Rows
                listItem = New ItemWithID(row(1).ToString, row(0).ToString)
                lst.Items.Add(listItem)
            Next
            lst.EndUpdate()
            lst.Visible = True
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ReadInParameters()

        ' List selection matches items already loaded, so this relies on Load filling the lists
        ' first.
        FillCheckBoxWithKeyValue(chkAcknowledged, "Acknowledged")
        FillCheckBoxWithKeyValue(chkServerGenerated, "ServerGenerated")

        FillListBoxWithKeyValue(lstDoorIDs, "DoorIDs")
        FillListBoxWithKeyValue(lstUserIDs, "UserIDs")
        FillListBoxWithKeyValue(lstReaderIDs, "ReaderIDs")


        FillDateBoxWithKeyValue(dtpFromDateTime, "FromDateTime")
        FillDateBoxWithKeyValue(dtpToDateTime, "ToDateTime")

        FillTextBoxWithKeyValue(txtSearchText, "SearchText")
    End Sub


    ''' <summary>
    ''' A missing key means "no filter" and shows as Indeterminate; "1" checks the box and any other
    ''' stored value unchecks it.
    ''' </summary>
    Private Sub FillCheckBoxWithKeyValue(chk As CheckBox, sKeyname As String)
        If m_dicSearchFilterParams.ContainsKey(sKeyname) Then
            chk.Checked = (m_dicSearchFilterParams.Item(sKeyname) = "1")
        Else
            chk.CheckState = CheckState.Indeterminate
        End If
    End Sub

    Private Sub FillListBoxWithKeyValue(lst As ListBox, sKeyname As String)
        'Clear Selection First
        lst.ClearSelected()

        If m_dicSearchFilterParams.ContainsKey(sKeyname) Then
            ' Wrapping in commas makes the match whole-ID. For example, stored "3,12" becomes
            ' ",3,12,", and ",1," is not found in it.
            Dim sValues As String = "," & m_dicSearchFilterParams.Item(sKeyname) & ","
            For i As Integer = 0 To lst.Items.Count - 1
                If sValues.Contains("," & lst.Items.Item(i).ID & ",") Then
                    lst.SetSelected(i, True)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' A valid stored date sets and checks the picker. A missing or unparsable value unchecks it,
    ''' meaning no time bound.
    ''' </summary>
    Private Sub FillDateBoxWithKeyValue(dtp As Windows.Forms.DateTimePicker, sKeyname As String)
        If m_dicSearchFilterParams.ContainsKey(sKeyname) Then
            If IsDate(m_dicSearchFilterParams.Item(sKeyname)) Then
                dtp.Text = Format(CDate(m_dicSearchFilterParams.Item(sKeyname)), "yyyy-MM-dd HH:mm:ss")

                dtp.Checked = True
            Else
                dtp.Text = ""
                dtp.Checked = False
            End If
        Else
            dtp.Text = ""
            dtp.Checked = False
        End If
    End Sub

    Private Sub FillTextBoxWithKeyValue(txt As Windows.Forms.TextBox, sKeyname As String)
        If m_dicSearchFilterParams.ContainsKey(sKeyname) Then
            txt.Text = Trim(m_dicSearchFilterParams.Item(sKeyname))
        Else
            txt.Text = ""
        End If
    End Sub

    Private Function ReadCheckBoxIntoKeyValueAndSearchString(chk As CheckBox, sKeyname As String, sFieldname As String) As String
        ReadCheckBoxIntoKeyValueAndSearchString = ""
        ' Indeterminate adds neither a key nor a condition. Every condition begins with " AND ",
        ' and BuildSearchFilterString strips the first one.
        If chk.CheckState = CheckState.Checked Then
            m_dicSearchFilterParams.Add(sKeyname, "1")
            ReadCheckBoxIntoKeyValueAndSearchString &= " AND " & sFieldname & " "
        ElseIf chk.CheckState = CheckState.Unchecked Then
            m_dicSearchFilterParams.Add(sKeyname, "0")
            ReadCheckBoxIntoKeyValueAndSearchString &= " AND " & sFieldname & "=0"
        End If
    End Function

    Private Function ReadListBoxIntoKeyValueAndSearchString(lst As ListBox, sKeyname As String, sFieldname As String) As String
        ReadListBoxIntoKeyValueAndSearchString = ""

        If lst.SelectedItems.Count > 0 Then
            Dim sValues As String = ""
            For Each item As ItemWithID In lst.SelectedItems
                sValues &= "," & item.ID
            Next
            ' Drops the leading comma. For example, IDs 4 and 7 give ",4,7", then "4,7", then "
            ' AND [m].door_id in(4,7)".
            sValues = sValues.Substring(1)
            m_dicSearchFilterParams.Add(sKeyname, sValues)
            ReadListBoxIntoKeyValueAndSearchString &= " AND " & sFieldname & " in(" & sValues & ")"
        End If
    End Function

    Private Function ReadDateBoxIntoKeyValueAndSearchString(dtp As Windows.Forms.DateTimePicker, sKeyname As String, sFieldname As String) As String
        ReadDateBoxIntoKeyValueAndSearchString = ""

        If dtp.Checked Then
            If Not (dtp.Value.ToString = "") Then
                If IsDate(dtp.Value.ToString) Then
                    ' Stores the culture-formatted ToString text, which FillDateBoxWithKeyValue
                    ' later parses back with IsDate and CDate.
                    m_dicSearchFilterParams.Add(sKeyname, dtp.Value.ToString)
                    ' The key name picks the bound: "From" gives >= and anything else gives <=.
                    ' STRFTIME renders the column in the same yyyy-MM-dd HH:mm:ss text, so
                    ' comparing strings orders them by time.
                    If sKeyname.Contains("From") Then
                        ReadDateBoxIntoKeyValueAndSearchString &= " AND STRFTIME('%Y-%m-%d %H:%M:%S'," & sFieldname & ") >= '" & Format(dtp.Value, "yyyy-MM-dd HH:mm:ss") & "'"
                    Else
                        ReadDateBoxIntoKeyValueAndSearchString &= " AND STRFTIME('%Y-%m-%d %H:%M:%S'," & sFieldname & ") <= '" & Format(dtp.Value, "yyyy-MM-dd HH:mm:ss") & "'"
                    End If
                Else
                    MsgBox("Bad " & sKeyname & " Ignored.", MsgBoxStyle.Information)
                End If
            End If
        End If
    End Function

    Private Sub BuildSearchFilterString()
        ' A fresh dictionary is needed each time, because Add throws on keys left from an earlier
        ' run.
        m_dicSearchFilterParams = New Dictionary(Of String, String)

        Dim sWhere As String = ""

        sWhere &= ReadCheckBoxIntoKeyValueAndSearchString(chkAcknowledged, "Acknowledged", "[m].acknowledged")
        sWhere &= ReadCheckBoxIntoKeyValueAndSearchString(chkServerGenerated, "ServerGenerated", "[m].server_generated")

        sWhere &= ReadListBoxIntoKeyValueAndSearchString(lstDoorIDs, "DoorIDs", "[m].door_id")
        sWhere &= ReadListBoxIntoKeyValueAndSearchString(lstUserIDs, "UserIDs", "[m].user_id")
        sWhere &= ReadListBoxIntoKeyValueAndSearchString(lstReaderIDs, "ReaderIDs", "[m].reader_id")

        sWhere &= ReadDateBoxIntoKeyValueAndSearchString(dtpFromDateTime, "FromDateTime", "[m].timestamp")
        sWhere &= ReadDateBoxIntoKeyValueAndSearchString(dtpToDateTime, "ToDateTime", "[m].timestamp")

        Dim sSearchText As String = txtSearchText.Text.Trim
        If Not (sSearchText = "") Then
            m_dicSearchFilterParams.Add("SearchText", sSearchText)

            'Split SearchText by string quotes(use quotes to keep word together inside them)
            Dim sSplits As String() = sSearchText.Split(Chr(34))
            Dim bQuotedString As Boolean = False
            ' The flag toggles even for empty pieces so that parity holds; a leading quote yields
            ' an empty first piece and the next piece counts as quoted.
            For Each sTmpString As String In sSplits

                If Not (sTmpString = "") Then
                    If bQuotedString Then
                        'Use the SearchText of this string quoted
                        sWhere &= " AND [m].content like '%" & sTmpString.Replace("'", "''") & "%'"
                    Else
                        'This string was unquoted, so let's use each pattern in the search
                        Dim sSearchwords As String() = sTmpString.Split(" "c)
                        For Each sTmpsearchword As String In sSearchwords
                            If Not (sTmpsearchword = "") Then
                                ' Doubling single quotes keeps the word inside the SQL literal. %
                                ' and _ are not escaped and so act as LIKE wildcards.
                                sWhere &= " AND [m].content like '%" & sTmpsearchword.Replace("'", "''") & "%'"
                            End If
                        Next
                    End If
                End If

                'Toggle the quote flag of each word between quotes
                bQuotedString = Not bQuotedString
            Next
        End If


        If Not sWhere = "" Then
            ' Substring(4) removes the leading " AND" and leaves a leading space, so " AND
            ' [m].acknowledged=0" becomes " [m].acknowledged=0". With no conditions, "WhereClause"
            ' is stored as "".
            sWhere = sWhere.Substring(4)
        End If
        m_dicSearchFilterParams.Add("WhereClause", sWhere)
    End Sub

    ''' <summary>
    ''' ByRef lets the rebuilt dictionary reach the caller. Any non-Cancel result, normally OK,
    ''' copies it back, while Cancel and closing the window leave the caller's dictionary as it was.
    ''' </summary>
    Public Function ShowMessageSearchFilterForm(ByRef dicSearchFilterParams As Dictionary(Of String, String)) As DialogResult
        m_dicSearchFilterParams = dicSearchFilterParams

        ShowMessageSearchFilterForm = Me.ShowDialog
        If Not (ShowMessageSearchFilterForm = DialogResult.Cancel) Then
            dicSearchFilterParams = m_dicSearchFilterParams
        End If

    End Function

End Class
