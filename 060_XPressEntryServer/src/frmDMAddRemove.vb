' Lets the user add, rename, re-prefix and remove data manager entries, which are kept as
' hashtables in the global settings list, and checks database rows against their prefixes.
' LoadData fills a type combo from the available data manager types and fills a list box with one
' DMListItem per settings hashtable, recording where each came from. Edits typed into the name and
' prefix boxes are written straight into the selected item. SaveData matches items to hashtables
' by dm_guid: unmatched hashtables are deleted, matched ones are updated, and items with no guid
' become new entries. LoadData must run before SaveData, because it creates the database object
' that SaveData's prefix update uses.
Imports System.Text
Imports Ralvaria.Utilities.modGeneral

Public Class frmDMAddRemove
    Implements ISubSettingsForm


    ''' <summary>
    ''' Pairs of data manager type number and plugin Type, used for the combo and the features
    ''' window. This stays unchanged if fetching the list throws.
    ''' </summary>
    Private lstDM As List(Of KeyValuePair(Of Integer, Type)) = Nothing
    ''' <summary>
    ''' Set while code fills controls, so the change handlers neither raise SetRecordDirty nor write
    ''' into list items.
    ''' </summary>
    Private m_bFillingFields As Boolean = False

    Public Event SetRecordDirty(ByVal bSet As Boolean) Implements ISubSettingsForm.SetRecordDirty
    Public Event ReloadAllDataManagerSubForms()
    Public Event DataManagerAddedOrRemoved()

    Dim m_db As Ralvaria.Utilities.cDb = Nothing

    ''' <summary>
    ''' Rebuilds both controls from the current settings, so any unsaved list edits are discarded.
    ''' SaveData calls it at its end to show the saved state.
    ''' </summary>
    Public Sub LoadData() Implements ISubSettingsForm.LoadData
        m_bFillingFields = True
        m_db = New Ralvaria.Utilities.cDb(Ralvaria.DatabaseSync.modDatabase.g_sConn,
                                         Ralvaria.Utilities.cDb.GetDbConnNameType(Ralvaria.DatabaseSync.modDatabase.g_iConnType))

        Dim sError As String = ""
        Try
            lstDM = cDataManagePlugin.GetDataManagerList(sError)
        Catch ex As Exception
            AddToAppSpecificDatabaseLog("Error Loading DataManager List: " & vbCrLf & sError & vbCrLf & GetExceptionText(ex, 25), Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        End Try

        If lstDM IsNot Nothing Then
            ' Sorts by the displayed text, the enum name with underscores shown as spaces, so the
            ' combo lists types alphabetically.
            lstDM = (From x In lstDM Order By CType(x.Key, DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE).ToString.Replace("_", " ")).ToList

            cboDataManagerType.Items.Clear()

            ' The "NONE" entry with ID 0 always comes first, even when the type list could not be
            ' loaded. btnAdd_Click ignores it.
            cboDataManagerType.Items.Add(New ItemWithIDAndCType("NONE", 0, Nothing))
            For Each _valuePair As KeyValuePair(Of Integer, Type) In lstDM
                Dim _ItemType As DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE = CType(_valuePair.Key, DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE)
                cboDataManagerType.Items.Add(New ItemWithIDAndCType(_ItemType.ToString().Replace("_", " "), _ItemType, _valuePair.Value))
            Next
        Else
            cboDataManagerType.Items.Clear()
            cboDataManagerType.Items.Add(New ItemWithIDAndCType("NONE", 0, Nothing))
        End If


        lstInstalledDataManagers.Items.Clear()
        For Each _hash As Hashtable In g_Settings.DataManagerSettingsList
            Dim _DatMngType As DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE = CInt(_hash("data_manager_type"))
            Dim _dmGUID As Guid = IIf(_hash.ContainsKey("dm_guid"), _hash("dm_guid"), Guid.Empty)
            Dim _dmName As String = NullToString(_hash("data_manager_name"), "")
            Dim _idPrefix As String = NullToString(_hash("id_prefix"), "")

            If String.IsNullOrEmpty(_dmName) Then
                _dmName = "Existing - " & _DatMngType.ToString()
            End If

            ' The box is cleared just above, so Items.Count equals this hashtable's position in
            ' the settings list. SaveData relies on that position to find entries saved without a
            ' dm_guid.
            lstInstalledDataManagers.Items.Add(New DMListItem(_DatMngType, _dmGUID, _dmName, _idPrefix) With {.SettingsIndex = lstInstalledDataManagers.Items.Count})
        Next

        ' Prefix fields are shown only when more than one data manager is installed; a single
        ' manager may have an empty prefix.
        If lstInstalledDataManagers.Items.Count > 1 Then
            lblDMPrefix.Visible = True
            txtIDPrefix.Visible = True
        Else
            lblDMPrefix.Visible = False
            txtIDPrefix.Visible = False
        End If

        txtDMName.Text = ""
        txtIDPrefix.Text = ""

        ' Clearing the combo selection here runs its change handler while the flag is still set,
        ' so that handler does nothing.
        cboDataManagerType.SelectedIndex = -1

        m_bFillingFields = False
    End Sub

    ''' <summary>
    ''' Returns False as soon as any listed item, including one the user just added, already has
    ''' exactly this prefix. The comparison is case-sensitive.
    ''' </summary>
    Public Function EnsurePrefixIsUnique(ByVal prefix As String)
        For Each item As DMListItem In lstInstalledDataManagers.Items
            If item.Prefix = prefix Then
                Return False
            End If
        Next
        Return True
    End Function

    Public Function GetForm() As Form Implements ISubSettingsForm.GetForm
        Return Me
    End Function

    ''' <summary>
    ''' One installed data manager as shown in the list box. The list box itself holds the working
    ''' copy of the settings until SaveData writes it back.
    ''' </summary>
    Private Class DMListItem
        Public iType As DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE = 0
        Public guid As Guid
        Public Name As String = ""
        Public Prefix As String = ""
        ' Position of the settings entry this item was loaded from, -1 for items added since the
        ' last save.
        Public SettingsIndex As Integer = -1

        Public Sub New(inputType As Integer, inputguid As Guid, inputName As String, inputPrefix As String)
            iType = inputType
            guid = inputguid
            Name = inputName
            Prefix = inputPrefix

        End Sub

        ''' <summary>
        ''' Shows the name, or the type name when the name is empty, followed by the prefix, for
        ''' example "Main - Prefix(AB) ".
        ''' </summary>
        Overrides Function ToString() As String
            Dim sRet As String = iType.ToString()
            If Not String.IsNullOrEmpty(Name) Then
                sRet = Name
            End If

            sRet &= " - Prefix(" & Prefix & ") "
            Return sRet

        End Function

    End Class

    ''' <summary>
    ''' Combo entry that also carries the plugin Type for its data manager type; it is Nothing for
    ''' the "NONE" entry.
    ''' </summary>
    Private Class ItemWithIDAndCType
        Inherits Ralvaria.Forms.ItemWithID
        Public _Type As Type

        Public Sub New(sValue As String, sID As String, t As Type)
            MyBase.New(sValue, sID)
            _Type = t
        End Sub
        ' Return the ToString of the Value object.
        Public Overrides Function ToString() As String
            Return MyBase.ToString()
        End Function

        Public Function ToStringBase() As String
            Return MyBase.ToString()
        End Function

    End Class

    ''' <summary>
    ''' Because this is an Async Sub, control returns to the caller at the first Await. Code after
    ''' the call can therefore run before the prefix update, the reload and the events have
    ''' finished.
    ''' </summary>
    Public Async Sub SaveData() Implements ISubSettingsForm.SaveData
        Dim m_bRecalcData As Boolean = False
        'Find the hashtables of data managers that have been removed
        Dim _DataMngrSettingsList As List(Of Hashtable) = New List(Of Hashtable)
        Dim _lSettingsList As List(Of Hashtable) = g_Settings.DataManagerSettingsList
        ' Kept entries saved without dm_guid get one now, matched to their items by load position.
        For Each item As DMListItem In lstInstalledDataManagers.Items
            ' Only items loaded from settings have SettingsIndex of 0 or more. Items added since
            ' the load keep Guid.Empty here and become new entries further down.
            If item.guid = Guid.Empty AndAlso item.SettingsIndex >= 0 Then
                item.guid = Guid.NewGuid()
                _lSettingsList(item.SettingsIndex)("dm_guid") = item.guid
            End If
        Next
        ' Any hashtable whose dm_guid matches no list item was removed in the UI. Its removal is
        ' deferred because the list cannot change while it is being enumerated.
        For Each _hash As Hashtable In _lSettingsList
            Dim _dmHasBeenRemoved As Boolean = True
            For Each item As DMListItem In lstInstalledDataManagers.Items
                If item.guid <> Guid.Empty AndAlso item.guid = CType(_hash("dm_guid"), Guid) Then
                    _dmHasBeenRemoved = False
                    Exit For
                End If
            Next
            If _dmHasBeenRemoved Then
                _DataMngrSettingsList.Add(_hash)

            End If
        Next

        'Remove the hashtables of those removed from the updated list
        For Each _hash As Hashtable In _DataMngrSettingsList
            ' Removals are applied even if the prefix check below fails. The removed entry's
            ' dm_guid and prefix are passed so its imported data can be cleared.
            _lSettingsList.Remove(_hash)
            m_bRecalcData = True
            frmSingleDataMgr.ClearExternalData(CType(_hash("dm_guid"), Guid), CType(_hash("id_prefix"), String))
        Next

        ' Prefixes are checked together, for example ["AB","AB"] or ["","X"] fail, so a single bad
        ' item stops every add, rename and prefix change.
        Dim _lPrefixes As List(Of String) = (From item In lstInstalledDataManagers.Items.OfType(Of DMListItem)() Select item.Prefix).ToList()
        'First check if prefixes are unique and alphanumeric
        If CheckValidPrefixes(_lPrefixes) Then
            For Each _DMItem As DMListItem In lstInstalledDataManagers.Items
                Dim bAdded As Boolean = False
                Dim bPrefixUnique As Boolean = True
                'Check whether another data manager already uses this prefix
                For Each _hash As Hashtable In _lSettingsList
                    ' The prefix counts as taken only when another entry, that is one with a
                    ' different dm_guid, already stores it. An item's own saved prefix does not
                    ' block it.
                    If _hash("id_prefix") = _DMItem.Prefix And CType(_hash("dm_guid"), Guid) <> _DMItem.guid Then
                        bPrefixUnique = False
                        Exit For
                    End If
                Next

                ' This finds the stored entry for the item. New items have Guid.Empty, so they
                ' never match an entry that has a guid.
                For Each _hash As Hashtable In _lSettingsList
                    If CType(_hash("dm_guid"), Guid) = _DMItem.guid Then
                        bAdded = True
                        If _DMItem.guid <> Guid.Empty Then
                            _hash("data_manager_name") = _DMItem.Name
                        End If

                        ' The stored prefix changes only after UpdateDataManagerPrefix succeeds.
                        ' Until then the entry keeps the old prefix, which is passed as the value
                        ' to replace.
                        If bPrefixUnique And _DMItem.Prefix <> _hash("id_prefix") Then
                            Dim _msgBox As New frmMsgBox
                            Dim _tknSource As New Threading.CancellationTokenSource
                            _msgBox.MessageBoxShow("Updating prefix...", MsgBoxStyle.OkCancel, 10, Color.White, Color.Black, Color.Black, Nothing, 0, _tknSource)
                            _msgBox.btn2.Enabled = False
                            ' The message box and the token source go to the update so it can
                            ' report progress. The settings list goes to it so it can see the
                            ' other entries.
                            Dim _ret As DataManagerBase.cBaseDataManager.UpdatePrefixResult = Await DataManagerBase.cBaseDataManager.UpdateDataManagerPrefix(_hash("id_prefix"), _DMItem.Prefix, m_db, _msgBox, _tknSource, _lSettingsList)
                            _tknSource.Dispose()
                            _tknSource = Nothing
                            ' On both outcomes the dialog is left with only its second button
                            ' enabled, so the user has to close it.
                            If Not _ret.bRet Then
                                _msgBox.lblMsg.Text = "Error Changing Prefix: " & _ret.sErr
                                _msgBox.btn2.Enabled = True
                                _msgBox.btn1.Enabled = False
                            Else
                                _msgBox.lblMsg.Text = "Prefix Changed Successfully"
                                _msgBox.btn2.Enabled = True
                                _msgBox.btn1.Enabled = False
                                _hash("id_prefix") = _DMItem.Prefix
                            End If
                            m_bRecalcData = True
                        End If
                    End If
                Next

                ' A new entry gets a fresh dm_guid and starts disabled. The item's guid stays
                ' Guid.Empty, but the LoadData call below reloads the items with their new guids.
                If Not bAdded Then
                    Dim _newDMHashtable As New Hashtable
                    _newDMHashtable("dm_guid") = Guid.NewGuid()
                    _newDMHashtable("data_manager_name") = _DMItem.Name
                    _newDMHashtable("enable_data_manager") = False
                    _newDMHashtable("data_manager_type") = CInt(_DMItem.iType)
                    _newDMHashtable("id_prefix") = _DMItem.Prefix
                    _lSettingsList.Add(_newDMHashtable)
                    m_bRecalcData = True
                End If
            Next
        Else
            MsgBox("Added Data Managers must have unique, non-empty, alphanumeric prefixes")
        End If

        ' This writes the edited list back, then tells the other data manager sub-forms and this
        ' form to reload from it.
        g_Settings.DataManagerSettingsList = _lSettingsList
        RaiseEvent ReloadAllDataManagerSubForms()
        LoadData()

        ' The event fires only if an entry was removed, added or had a prefix update attempted;
        ' renames alone do not raise it.
        If m_bRecalcData Then
            RaiseEvent DataManagerAddedOrRemoved()
        End If
    End Sub

    'Checks that each prefix is unique and also alphanumeric
    Private Function CheckValidPrefixes(ByVal lPrefixes As List(Of String)) As Boolean
        Dim _result As Boolean = True
        ' Duplicates fail first; two empty prefixes also count as duplicates.
        _result = lPrefixes.Distinct().Count() = lPrefixes.Count
        If (_result) Then
            For Each prefix In lPrefixes

                ' An empty prefix is allowed only when it is the sole prefix, for example [""]
                ' passes but ["","X"] fails.
                If (lPrefixes.Count > 1 AndAlso String.IsNullOrEmpty(prefix)) Then
                    _result = False
                    Exit For
                End If

                For Each c As Char In prefix
                    ' Letters, digits and underscore are accepted, so "A_1" passes and "A-1"
                    ' fails.
                    If Not Char.IsLetterOrDigit(c) And Not CStr(c) = "_" Then
                        _result = False
                        Exit For
                    End If
                Next

                If Not _result Then
                    Exit For
                End If

            Next
        End If
        Return _result

    End Function

    Private Sub ShowAllFeaturesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShowAllFeaturesToolStripMenuItem.Click
        Dim _frmDMFeatures As New frmDMFeatures(lstDM)
        _frmDMFeatures.Show()
        _frmDMFeatures.BringToFront()
    End Sub

    Private Sub lstInstalledDataManagers_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstInstalledDataManagers.SelectedIndexChanged
        If lstInstalledDataManagers.SelectedIndex >= 0 Then
            m_bFillingFields = True
            ' The flag stops the text and combo assignments below from marking the record dirty or
            ' writing back into this item.
            Dim _DMItem As DMListItem = CType(lstInstalledDataManagers.Items(lstInstalledDataManagers.SelectedIndex), DMListItem)
            txtDMName.Text = _DMItem.Name
            If _DMItem.Prefix <> "" Or lstInstalledDataManagers.Items.Count > 1 Then
                lblDMPrefix.Visible = True
                txtIDPrefix.Visible = True
            Else
                lblDMPrefix.Visible = False
                txtIDPrefix.Visible = False
            End If
            txtIDPrefix.Text = _DMItem.Prefix
            ' This shows the item's type in the combo without changing the item.
            Ralvaria.Forms.ItemWithID.SetComboEntry(cboDataManagerType, _DMItem.iType, False)
            m_bFillingFields = False
        End If
    End Sub

    ''' <summary>
    ''' A type other than "NONE" must be selected, and adding to a non-empty list asks for
    ''' confirmation first.
    ''' </summary>
    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        If cboDataManagerType.SelectedIndex < 0 Then Exit Sub

        Dim iDataMngType As DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE = CType((CType(cboDataManagerType.SelectedItem, ItemWithIDAndCType)).ID, DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE)

        If iDataMngType = DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE.NONE Then Exit Sub

        If lstInstalledDataManagers.Items.Count > 0 Then
            If (MsgBox("Are you sure you would like to add another data manager?", MsgBoxStyle.YesNo) <> MsgBoxResult.Yes) Then
                Exit Sub
            End If
        End If

        If Not m_bFillingFields Then
            RaiseEvent SetRecordDirty(True)
        End If

        Dim newItem As DMListItem
        newItem = New DMListItem(iDataMngType, Guid.Empty, txtDMName.Text, txtIDPrefix.Text)

        ' When other managers already exist, every manager needs a distinct prefix. The new one
        ' takes its type name, for example "X", and existing items with empty prefixes get their
        ' own type names.
        If lstInstalledDataManagers.Items.Count > 0 Then
            newItem.Prefix = iDataMngType.ToString()
            lblDMPrefix.Visible = True
            txtIDPrefix.Visible = True

            Dim iNumDataMngrsOfSameType As Object = 0
            For i As Integer = 0 To lstInstalledDataManagers.Items.Count() - 1
                Dim exists As DMListItem = CType(lstInstalledDataManagers.Items(i), DMListItem)
                If String.IsNullOrEmpty(exists.Prefix) Then
                    exists.Prefix = exists.iType.ToString()
                End If
                If exists.iType = newItem.iType Then
                    iNumDataMngrsOfSameType += 1
                End If
                ' The same object is assigned back to its slot so the list box shows its updated
                ' text.
                lstInstalledDataManagers.Items(i) = exists
            Next
            ' This makes the prefix unique per type. With two managers of type X already listed,
            ' the new one gets prefix and name "X2".
            If iNumDataMngrsOfSameType > 0 Then
                newItem.Prefix &= iNumDataMngrsOfSameType
                newItem.Name = newItem.Prefix
            End If
        End If

        lstInstalledDataManagers.Items.Add(newItem)

    End Sub

    Private Sub btnRemove_Click(sender As Object, e As EventArgs) Handles btnRemove.Click
        If lstInstalledDataManagers.SelectedIndex >= 0 Then
            If Not m_bFillingFields Then
                RaiseEvent SetRecordDirty(True)
            End If

            lstInstalledDataManagers.Items.RemoveAt(lstInstalledDataManagers.SelectedIndex)
            ' Once fewer than two managers remain, the prefix fields are hidden and cleared.
            If lstInstalledDataManagers.Items.Count < 2 Then
                lblDMPrefix.Visible = False
                txtIDPrefix.Visible = False
                txtIDPrefix.Text = ""
            End If
        End If
    End Sub

    Private Sub txtDMName_TextChanged(sender As Object, e As EventArgs) Handles txtDMName.TextChanged
        If m_bFillingFields Then Exit Sub
        RaiseEvent SetRecordDirty(True)
        If lstInstalledDataManagers.SelectedIndex >= 0 Then
            Dim _DMItem As DMListItem = CType(lstInstalledDataManagers.Items(lstInstalledDataManagers.SelectedIndex), DMListItem)
            _DMItem.Name = txtDMName.Text
            ' The same object is assigned back so the list box text reflects the new name; the
            ' prefix handler below does the same.
            lstInstalledDataManagers.Items(lstInstalledDataManagers.SelectedIndex) = _DMItem
        End If
    End Sub

    Private Sub txtIDPrefix_TextChanged(sender As Object, e As EventArgs) Handles txtIDPrefix.TextChanged
        If m_bFillingFields Then Exit Sub
        RaiseEvent SetRecordDirty(True)
        If lstInstalledDataManagers.SelectedIndex >= 0 Then
            Dim _DMItem As DMListItem = CType(lstInstalledDataManagers.Items(lstInstalledDataManagers.SelectedIndex), DMListItem)
            _DMItem.Prefix = txtIDPrefix.Text
            lstInstalledDataManagers.Items(lstInstalledDataManagers.SelectedIndex) = _DMItem
        End If
    End Sub

    ''' <summary>
    ''' The flag guards against re-entry and keeps the text changes below from editing any list
    ''' item.
    ''' </summary>
    Private Sub cboDataManagerType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboDataManagerType.SelectedIndexChanged
        If m_bFillingFields Then Exit Sub
        m_bFillingFields = True
        If sender.SelectedItem IsNot Nothing Then
            ' Choosing a type starts a new manager, so the name and prefix boxes no longer edit the
            ' selected one.
            lstInstalledDataManagers.SelectedIndex = -1
            ' The name box starts with the chosen entry's Name value, and the prefix box is
            ' cleared.
            txtDMName.Text = sender.SelectedItem.Name
            txtIDPrefix.Text = ""
        End If
        m_bFillingFields = False
    End Sub

    ''' <summary>
    ''' Reports rows whose external_id has no known prefix, and badge numbers that appear more than
    ''' once. It reads the prefixes from the list box, so unsaved edits are included.
    ''' </summary>
    Private Sub btnDataIntegrityCheck_Click(sender As Object, e As EventArgs) Handles btnDataIntegrityCheck.Click

        Dim _sFields As String = ""
        For Each item As DMListItem In lstInstalledDataManagers.Items
            Dim _sPrefix As String = item.Prefix
            If Not String.IsNullOrWhiteSpace(_sPrefix) Then
                If Not String.IsNullOrEmpty(_sFields) Then
                    _sFields &= " OR "
                End If
                ' Quotes are doubled, and the backslash escapes the underscore so it matches
                ' literally. For prefix AB this matches "AB_12" but not "ABC" or "AB12".
                _sFields &= " (external_id LIKE '" & _sPrefix.Replace("'", "''") & "\_%' ESCAPE '\') "
            End If
        Next
        If String.IsNullOrEmpty(_sFields) Then
            MsgBox("Must have at least one data manager with a prefix")
            Exit Sub
        End If

        Dim _hashOfBadTables As New Hashtable
        ' Each list value names a table, except ACTIVITIES, which maps to badge_activities; the
        ' value 11 and ALL are skipped.
        For Each eList As DataManagerBase.modDataManagerEnums.LISTS In [Enum].GetValues(GetType(DataManagerBase.modDataManagerEnums.LISTS))
            Dim sListName As String = eList.ToString()
            If eList = DataManagerBase.modDataManagerEnums.LISTS.ACTIVITIES Then
                sListName = "badge_activities"
            ElseIf eList = 11 OrElse eList = DataManagerBase.modDataManagerEnums.LISTS.ALL Then
                Continue For
            End If
            ' This counts rows that have a non-empty external_id but match none of the prefix
            ' patterns; tables with a count of zero are left out of the report.
            Dim iCount As Integer = Ralvaria.DatabaseSync.modDatabase.ExecuteScalarQuery("SELECT COUNT(id) FROM " & sListName &
                                                             " WHERE external_id IS NOT NULL AND external_id <> '' and NOT (" & _sFields & ")", "", Nothing, Nothing, "")
            If iCount > 0 Then
                _hashOfBadTables(eList) = iCount
            End If
        Next

        Dim _sb As New StringBuilder
        If _hashOfBadTables.Keys.Count > 0 Then
            _sb.AppendLine("The following tables have external data without proper prefixes:")
            For Each eList As DataManagerBase.modDataManagerEnums.LISTS In _hashOfBadTables.Keys
                _sb.AppendLine(eList.ToString() & ":" & _hashOfBadTables(eList).ToString())
            Next
        End If

        ' This returns at most 50 rows for badge numbers that appear more than once among rows
        ' where deleted_at is NULL.
        Dim _sSelComand As String = "SELECT TOP 50 id,badge_no, facility_code from badges where badges.badge_no IN 
(SELECT  badge_no
FROM badges
WHERE deleted_at IS NULL
group by badge_no
HAVING COUNT(Badge_no) > 1
) ORDER by badge_no ASC "
        Dim _sErr As String = ""
        Dim _rows As DataRowCollection = Ralvaria.DatabaseSync.modDatabase.GetDataRowsBySQL(_sSelComand, Nothing, Nothing, _sErr, -1)
        If _rows IsNot Nothing AndAlso _rows.Count > 0 Then
            ' Exactly 50 rows means the limit may have cut the results short, so the report says
            ' "at least".
            If _rows.Count = 50 Then
                _sb.AppendLine("At least the following duplicate Badge #'s:")
            Else
                _sb.AppendLine("The following duplicate Badge #'s:")
            End If
            For Each _row As DataRow In _rows
                _sb.Append(NullToString(_row("badge_no"), "") & "/" & NullToString(_row("facility_code"), "") & ",")
            Next
            ' This drops the comma left after the last badge/facility pair.
            _sb.Length -= 1

        End If


        ' An empty builder means both checks found nothing.
        If _sb.Length = 0 Then
            MsgBox("No Improperly Prefixed Data or Duplicate Badge #'s Found")
        Else
            MsgBox(_sb.ToString())
        End If

    End Sub
End Class
