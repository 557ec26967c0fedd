' Shows a modal dialog that edits a Hashtable of options for the S2 data manager: server login,
' partition choices, card format codes and custom field mappings. ShowS2DataSetup passes the table
' in, and Load copies it into the controls. Load then creates one S2DataManager from the table and
' uses it to fill the partition lists and the card format grid. SaveSettings copies the controls
' back into the table and passes it to the manager again. Partition and card format choices live
' in text boxes as delimited strings, which the change handlers rewrite and BuildOptionsHashTable
' copies. m_bLoading keeps those handlers quiet while Load fills the controls.
Imports RestSharp
Imports Ralvaria.Models
Imports Ralvaria.Networking
Imports Ralvaria.Utilities
Imports DataManagerBase.modDataManagerEnums
Imports System.Windows.Forms

Public Class frmS2DataManager

    ''' <summary>
    ''' Same instance the caller passed in, unless it was Nothing. BuildOptionsHashTable writes into
    ''' it in place, so the caller's table changes even before the ByRef copy-back.
    ''' </summary>
    Private m_htOptions As Hashtable
    Private m_dbConnInternal As cDb = Nothing
    ''' <summary>
    ''' Created once by GetInternalDM and reused by every later call. SaveSettings uses it without a
    ''' Nothing check, so GetInternalDM must run first.
    ''' </summary>
    Private m_TestS2DM As S2DataManager
    Public Delegate Sub DelayEvaluateCheckedItemsDelegate()
    ''' <summary>
    ''' Stays True until the end of Load so that the ItemCheck, CellValidating and CellValueChanged
    ''' handlers ignore the changes Load makes in code.
    ''' </summary>
    Private m_bLoading As Boolean = True
    ''' <summary>
    ''' One-shot timers, one per partition list. Each check disposes the pending timer and starts a
    ''' new one, so a quick series of checks usually ends in a single rebuild of the text box.
    ''' </summary>
    Private m_tmrUserPartitions As System.Threading.Timer = Nothing
    Private m_tmrSystemPartitions As System.Threading.Timer = Nothing

    ''' <summary>
    ''' Returns the dialog result and assigns m_htOptions back to htOptions. If the caller passed
    ''' Nothing, this hands back the table Load created.
    ''' </summary>
    Public Function ShowS2DataSetup(ByRef htOptions As Hashtable, db As cDb) As DialogResult
        m_htOptions = htOptions
        m_dbConnInternal = db
        Dim res As DialogResult = Me.ShowDialog()
        htOptions = m_htOptions
        Return res
    End Function

    Private Sub frmS2DataManager_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Every close reports OK. Only btnOK_Click saves the controls first, so closing another
        ' way keeps what Load or Test Connect last wrote.
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub frmS2DataManager_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Hidden; it only holds the serialized card format string that the grid handlers keep
        ' current.
        txtCardFormats.Visible = False
        m_bLoading = True
        If m_htOptions Is Nothing Then
            m_htOptions = New Hashtable()
        End If

        '   Fill the dialog options from the Hashtable:
        If m_htOptions.Contains("server_url") Then
            txtServerURL.Text = CType(m_htOptions("server_url"), String)
        End If
        If m_htOptions.Contains("username") Then
            txtUsername.Text = CType(m_htOptions("username"), String)
        End If
        If m_htOptions.Contains("password") Then
            txtPassword.Text = CType(m_htOptions("password"), String)
        End If
        If m_htOptions.Contains("large_picture") Then
            chkLargePicturePull.Checked = CType(m_htOptions("large_picture"), Boolean)
        End If
        If m_htOptions.Contains("muster_only") Then
            chkMusterOnly.Checked = CType(m_htOptions("muster_only"), Boolean)
        End If

        ' Must run before the fill calls and SaveSettings below, which depend on m_TestS2DM. It
        ' receives the table as passed in, not yet rebuilt from the controls.
        GetInternalDM()

        If (m_htOptions.ContainsKey("partitions")) Then
            txtPartitionsUser.Text = CStr(m_htOptions("partitions"))
        End If
        If (m_htOptions.ContainsKey("partitions_system")) Then
            txtPartitionsSystem.Text = CStr(m_htOptions("partitions_system"))
        End If
        If (m_htOptions.ContainsKey("card_formats")) Then
            txtCardFormats.Text = CStr(m_htOptions("card_formats"))
        End If
        If m_htOptions.Contains("use_freedom_mode") Then
            chkUseFreedomMode.Checked = CType(m_htOptions("use_freedom_mode"), Boolean)
        End If
        If m_htOptions.Contains("add_formats_to_badge_ids") Then
            chkAddFormatsToBadgeIDs.Checked = CType(m_htOptions("add_formats_to_badge_ids"), Boolean)
        End If
        ' Both fills read the text boxes loaded just above. While m_bLoading is True, setting
        ' checks here starts no timers.
        FillPartitionsCombo()
        FillCardFormatDataGrid()

        ' A missing "CustomFields" key, or a value that is not a Hashtable, gives an empty table.
        Dim htCustomFields As Hashtable = Nothing
        If m_htOptions.ContainsKey("CustomFields") Then
            If TypeOf (m_htOptions("CustomFields")) Is Hashtable Then
                htCustomFields = CType(m_htOptions("CustomFields"), Hashtable)
            Else
                htCustomFields = New Hashtable()
            End If
        Else
            htCustomFields = New Hashtable()
        End If

        ' SaveSettings replaces "CustomFields" with the custom fields control's output before that
        ' control is loaded. The next line puts back the table read earlier.
        SaveSettings()
        m_htOptions("CustomFields") = htCustomFields

        Dim tableDataType As List(Of Ralvaria.Models.UDFData) = New List(Of Ralvaria.Models.UDFData)
        Dim qry As String = "SELECT * FROM udfs WHERE deleted_at IS NULL"
        ' Loads the udfs rows not marked deleted. A Nothing result leaves tableDataType empty.
        Dim dtCustomTableData As DataTable = m_dbConnInternal.GetDataTableBySQL(qry, Nothing, Nothing, "")
        If dtCustomTableData IsNot Nothing Then
            For Each dr As DataRow In dtCustomTableData.Rows
                tableDataType.Add(New Ralvaria.Models.UDFData(dr))
            Next
        End If

        If Not m_TestS2DM Is Nothing Then
            ' The user table's fields come from the manager, so this branch needs GetInternalDM to
            ' have run.
            CtlCustomFields1.LoadDictionaryOfCustomFields(htCustomFields, m_TestS2DM.GetTableDataFields(LISTS.USERS), Nothing, tableDataType)
        Else
            CtlCustomFields1.LoadDictionaryOfCustomFields(htCustomFields, Nothing, Nothing, tableDataType)
        End If

        m_bLoading = False
    End Sub

    Private Sub CreateOrLoadTestConnect()
        GetInternalDM()
        SaveSettings()
    End Sub

    Private Sub GetInternalDM()
        If m_TestS2DM Is Nothing Then
            m_TestS2DM = New S2DataManager()
            m_TestS2DM.SetSettings(m_htOptions, m_dbConnInternal)
        End If
    End Sub

    ''' <summary>
    ''' Order matters: the controls go into the table first, so the manager sees the current field
    ''' values.
    ''' </summary>
    Private Sub SaveSettings()
        BuildOptionsHashTable()
        m_TestS2DM.SetSettings(m_htOptions, m_dbConnInternal)
    End Sub

    ''' <summary>
    ''' Writes every key on every call, so an empty control overwrites a stored value with an empty
    ''' string or False.
    ''' </summary>
    Private Sub BuildOptionsHashTable()
        If m_htOptions Is Nothing Then
            m_htOptions = New Hashtable()
        End If
        m_htOptions("server_url") = txtServerURL.Text
        m_htOptions("username") = txtUsername.Text
        m_htOptions("password") = txtPassword.Text
        m_htOptions("large_picture") = chkLargePicturePull.Checked
        m_htOptions("muster_only") = chkMusterOnly.Checked
        m_htOptions("partitions") = txtPartitionsUser.Text
        m_htOptions("partitions_system") = txtPartitionsSystem.Text
        m_htOptions("card_formats") = txtCardFormats.Text
        m_htOptions("CustomFields") = CtlCustomFields1.GetDictionaryOfCustomFields(Nothing)
        m_htOptions("use_freedom_mode") = chkUseFreedomMode.Checked
        m_htOptions("add_formats_to_badge_ids") = chkAddFormatsToBadgeIDs.Checked
    End Sub

    Private Sub btnTestConnect_Click(sender As Object, e As System.EventArgs) Handles btnTestConnect.Click
        CreateOrLoadTestConnect()
        ' Pushes the latest entries to the manager before the login test.
        SaveSettings()

        Dim sError As String = ""
        Dim sSession As String = ""
        If m_TestS2DM.TestConnect(sSession, sError) Then
            ' On success, sSession holds the text shown as the SDK version.
            txtStatus.Text = "Successfully logged into S2.  SDK Version: " & sSession
            ' m_bLoading is False here, so re-checking saved partitions raises ItemCheck and
            ' rebuilds the partition text boxes.
            FillPartitionsCombo()
        Else
            txtStatus.Text = "Error! " & sError
        End If

    End Sub

    Private Sub btnOK_Click(sender As Object, e As System.EventArgs) Handles btnOK.Click
        SaveSettings()
        Me.Close()
    End Sub


#Region "Partitions"

    ''' <summary>
    ''' ItemCheck fires before the check state changes, so CheckedItems does not yet show it. The 20
    ''' ms timer reads the list after the change.
    ''' </summary>
    Private Sub clbPartitionsUser_ItemCheck(sender As Object, e As System.Windows.Forms.ItemCheckEventArgs) Handles clbPartitionsUser.ItemCheck
        If m_bLoading = False Then
            If m_tmrUserPartitions IsNot Nothing Then m_tmrUserPartitions.Dispose()
            m_tmrUserPartitions = New System.Threading.Timer(Sub() DelayEvaluateUserCheckedItems(), Nothing, 20, Threading.Timeout.Infinite)
        End If
    End Sub

    ''' <summary>
    ''' Delays evaluation so that the items are actually checked first before putting the text together.  And then invokes the call...
    ''' </summary>
    Private Sub DelayEvaluateUserCheckedItems()
        ' The timer callback runs off the UI thread. BeginInvoke queues this same method on the UI
        ' thread and returns, and the queued call does the work.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New DelayEvaluateCheckedItemsDelegate(AddressOf DelayEvaluateUserCheckedItems))
            Return
        End If

        ' Joins the IDs of the checked items. For example, IDs 3 and 7 give "3,7," and then "3,7";
        ' nothing checked gives an empty string.
        Dim sPartitions As String = ""
        For Each itm As Ralvaria.Forms.ItemWithID In clbPartitionsUser.CheckedItems
            sPartitions &= itm.ID & ","
        Next
        sPartitions = sPartitions.TrimEnd(","c)

        txtPartitionsUser.Text = sPartitions
    End Sub

    ''' <summary>
    ''' Same scheme as the user list, writing to txtPartitionsSystem instead.
    ''' </summary>
    Private Sub clbPartitionsSystem_ItemCheck(sender As Object, e As System.Windows.Forms.ItemCheckEventArgs) Handles clbPartitionsSystem.ItemCheck
        If m_bLoading = False Then
            If m_tmrSystemPartitions IsNot Nothing Then m_tmrSystemPartitions.Dispose()
            m_tmrSystemPartitions = New System.Threading.Timer(Sub() DelayEvaluateSystemCheckedItems(), Nothing, 20, Threading.Timeout.Infinite)
        End If
    End Sub

    ''' <summary>
    ''' Delays evaluation so that the items are actually checked first before putting the text together.  And then invokes the call...
    ''' </summary>
    Private Sub DelayEvaluateSystemCheckedItems()
        If Me.InvokeRequired Then
            Me.BeginInvoke(New DelayEvaluateCheckedItemsDelegate(AddressOf DelayEvaluateSystemCheckedItems))
            Return
        End If

        Dim sPartitions As String = ""
        For Each itm As Ralvaria.Forms.ItemWithID In clbPartitionsSystem.CheckedItems
            sPartitions &= itm.ID & ","
        Next
        sPartitions = sPartitions.TrimEnd(","c)

        txtPartitionsSystem.Text = sPartitions
    End Sub

    Private Sub btnCheckAllUser_Click(sender As Object, e As System.EventArgs) Handles btnCheckAllUser.Click
        ' Each SetItemChecked raises ItemCheck, which restarts the timer, so the text box is
        ' rebuilt once the loop settles.
        For i As Integer = 0 To clbPartitionsUser.Items.Count - 1
            clbPartitionsUser.SetItemChecked(i, True)
        Next
    End Sub

    Private Sub btnUncheckAllUser_Click(sender As Object, e As System.EventArgs) Handles btnUncheckAllUser.Click
        For i As Integer = 0 To clbPartitionsUser.Items.Count - 1
            clbPartitionsUser.SetItemChecked(i, False)
        Next
    End Sub

    Private Sub btnCheckAllSystem_Click(sender As Object, e As System.EventArgs) Handles btnCheckAllSystem.Click
        For i As Integer = 0 To clbPartitionsSystem.Items.Count - 1
            clbPartitionsSystem.SetItemChecked(i, True)
        Next
    End Sub

    Private Sub btnUncheckAllSystem_Click(sender As Object, e As System.EventArgs) Handles btnUncheckAllSystem.Click
        For i As Integer = 0 To clbPartitionsSystem.Items.Count - 1
            clbPartitionsSystem.SetItemChecked(i, False)
        Next
    End Sub

    ''' <summary>
    ''' Gets the partitions and inputs them into the combobox
    ''' </summary>
    Private Sub FillPartitionsCombo(Optional ByVal sSession As String = "")
        Dim sError As String = ""

        If Not m_TestS2DM Is Nothing Then
            ' Each element needs NAME and PARTITIONKEY children; a missing child throws when it is
            ' read below.
            Dim xmlResponseElements As System.Xml.XmlNodeList = m_TestS2DM.LogInAndGetPartitions(sError)

            If Not xmlResponseElements Is Nothing Then

                ' Both lists get the same partitions. A Nothing response leaves the current items
                ' in place.
                clbPartitionsUser.Items.Clear()
                For Each partition As Xml.XmlElement In xmlResponseElements
                    clbPartitionsUser.Items.Add(New Ralvaria.Forms.ItemWithID(partition("NAME").InnerText, partition("PARTITIONKEY").InnerText))
                Next

                clbPartitionsSystem.Items.Clear()
                For Each partition As Xml.XmlElement In xmlResponseElements
                    clbPartitionsSystem.Items.Add(New Ralvaria.Forms.ItemWithID(partition("NAME").InnerText, partition("PARTITIONKEY").InnerText))
                Next

            End If

            'Check the partitions that were saved... this may need some work if new options exist that are not in the database being checked 
            If Not String.IsNullOrEmpty(txtPartitionsUser.Text) Then
                ' Restores checks from the stored comma list. Entries are compared without
                ' trimming, so " 3" does not match ID "3". IDs not in the list are ignored, and
                ' once m_bLoading is False the timer rebuild drops them from the text.
                Dim aryPartitions() As String = txtPartitionsUser.Text.Split(","c)
                For Each sPart As String In aryPartitions
                    If (Not String.IsNullOrEmpty(sPart) AndAlso Not String.IsNullOrWhiteSpace(sPart.Trim())) Then
                        For i As Integer = 0 To clbPartitionsUser.Items.Count - 1
                            ' Exit For stops at the first item with a matching ID.
                            If CType(clbPartitionsUser.Items(i), Ralvaria.Forms.ItemWithID).ID = sPart Then
                                clbPartitionsUser.SetItemCheckState(i, CheckState.Checked)
                                Exit For
                            End If
                        Next
                    End If
                Next
            End If

            If Not String.IsNullOrEmpty(txtPartitionsSystem.Text) Then
                Dim aryPartitions() As String = txtPartitionsSystem.Text.Split(","c)
                For Each sPart As String In aryPartitions
                    If (Not String.IsNullOrEmpty(sPart) AndAlso Not String.IsNullOrWhiteSpace(sPart.Trim())) Then
                        For i As Integer = 0 To clbPartitionsSystem.Items.Count - 1
                            If CType(clbPartitionsSystem.Items(i), Ralvaria.Forms.ItemWithID).ID = sPart Then
                                clbPartitionsSystem.SetItemCheckState(i, CheckState.Checked)
                                Exit For
                            End If
                        Next
                    End If
                Next
            End If

        End If
    End Sub

#End Region

    ''' <summary>
    ''' Rebuilds the grid with one row per format name the manager returns. It reuses the stored
    ''' facility code and bit count for names already known, and uses 1 and -1 for others.
    ''' </summary>
    Private Sub FillCardFormatDataGrid()
        Dim sError As String = ""

        If Not m_TestS2DM Is Nothing Then
            Dim htLastFormatCodeValues As Hashtable = getFormatCodes()

            ' The list is read first so that a failed fetch leaves the grid untouched.
            Dim dictCurrentCardFormats As List(Of String) = m_TestS2DM.LogInAndGetCardFormats(sError)

            If Not dictCurrentCardFormats Is Nothing Then
                dgvCardFormats.Rows.Clear()

                For Each sCardName As String In dictCurrentCardFormats
                    'get the format code entry from the row if possible, if not, default to using facility code 1
                    Dim iFacilityCode As Integer = 1
                    ' -1 marks a format with no stored bit count.
                    Dim iBitcount As Integer = -1
                    Try
                        If htLastFormatCodeValues.ContainsKey(sCardName) Then
                            Dim kvpItems As KeyValuePair(Of String, Integer) = CType(htLastFormatCodeValues(sCardName), KeyValuePair(Of String, Integer))
                            Dim sVal As String = kvpItems.Key
                            iBitcount = kvpItems.Value
                            ' A facility code that is not numeric becomes 0, because TryParse sets
                            ' its output to 0 when it fails.
                            Integer.TryParse(sVal, iFacilityCode)
                        End If
                    Catch ex As Exception

                    End Try
                    ' Row values in the order name, facility code, bit count.
                    Dim objects() As Object = {sCardName, iFacilityCode, iBitcount}

                    dgvCardFormats.Rows.Add(objects)
                Next

                'clean up the little bit extra that may be there from items that no longer exist
                Dim htUpdatedStringCodes As Hashtable = getFormatCodesFromGrid()
                ' Rewrites the stored string from the grid, which drops formats the manager no
                ' longer returns.
                updateFormatCodes(htUpdatedStringCodes)
            Else
                txtStatus.Text = "Failed to get Card Formats: " & sError
            End If
        End If

    End Sub

    ''' <summary>
    ''' Parses "name::fc::bits" entries separated by "||". For example, "A::12::26||B::5::35" maps A
    ''' to ("12", 26). An entry with fewer than three parts, a non-integer bit count or a repeated
    ''' name throws and is skipped.
    ''' </summary>
    Private Function getFormatCodes() As Hashtable
        Dim htRet As New Hashtable()
        If Not String.IsNullOrEmpty(txtCardFormats.Text) Then
            Dim aryCodes() As String = Split(txtCardFormats.Text, "||")
            For Each sCode As String In aryCodes
                Try
                    htRet.Add(Split(sCode, "::")(0), New KeyValuePair(Of String, Integer)(Split(sCode, "::")(1), CType(Split(sCode, "::")(2), Integer)))
                Catch ex As Exception

                End Try
            Next
        End If

        Return htRet
    End Function

    ''' <summary>
    ''' Gives the same shape as getFormatCodes, keyed by format name with the facility code kept as
    ''' text, so updateFormatCodes can serialize either.
    ''' </summary>
    Private Function getFormatCodesFromGrid() As Hashtable
        Dim htRet As New Hashtable()


        For Each Row As DataGridViewRow In dgvCardFormats.Rows
            Try
                ' Any row whose bit count cannot convert, or whose format name repeats, is
                ' skipped. The other rows are still kept.
                htRet.Add(Row.Cells("colCardFormat").Value, New KeyValuePair(Of String, Integer)(CType(Row.Cells("colFC").Value, String), CType(Row.Cells("colBitCount").Value, Integer)))
            Catch ex As Exception

            End Try
        Next

        Return htRet
    End Function

    ''' <summary>
    ''' Turns each entry into "name::fc::bits||" and trims the pipes at the ends. For example,
    ''' A=("12",26) gives "A::12::26". Hashtable order is not defined, so the entries may not follow
    ''' grid order. An empty table gives an empty string.
    ''' </summary>
    Private Sub updateFormatCodes(ByVal ht As Hashtable)
        Dim sFinalString As String = ""

        Try
            ' A failed cast stops the loop but keeps the segments already built.
            For Each vEntry As DictionaryEntry In ht
                Dim kvp As KeyValuePair(Of String, Integer) = CType(vEntry.Value, KeyValuePair(Of String, Integer))
                sFinalString = CStr(sFinalString & (vEntry.Key & "::" & kvp.Key & "::" & kvp.Value & "||"))
            Next

        Catch ex As Exception

        End Try
        If Not String.IsNullOrEmpty(sFinalString) Then
            sFinalString = sFinalString.Trim("|"c)
        End If
        txtCardFormats.Text = sFinalString
    End Sub

    Private Sub dgvCardFormats_CellValidating(sender As Object, e As DataGridViewCellValidatingEventArgs) Handles dgvCardFormats.CellValidating
        If Not m_bLoading Then
            Dim sColName As String = dgvCardFormats.Columns(e.ColumnIndex).Name
            ' Clears the row error on every validation, whichever column is being edited.
            dgvCardFormats.Rows(e.RowIndex).ErrorText = ""

            If sColName = "colFC" Then
                Dim iFC As Integer = -1
                ' Only the facility code column is checked. A non-integer value cancels the edit
                ' so the cell keeps focus, and sets the row's error text.
                If Not Int32.TryParse(CStr(e.FormattedValue), iFC) Then
                    e.Cancel = True
                    dgvCardFormats.Rows(e.RowIndex).ErrorText = "the value must be numeric"
                End If
            End If
        End If
    End Sub

    Private Sub dgvCardFormats_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dgvCardFormats.CellValueChanged
        ' Each committed cell edit rewrites txtCardFormats, which BuildOptionsHashTable later
        ' stores as "card_formats".
        If Not m_bLoading Then
            Dim htUpdatedStringCodes As Hashtable = getFormatCodesFromGrid()
            updateFormatCodes(htUpdatedStringCodes)
        End If
    End Sub

End Class
