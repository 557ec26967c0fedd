' Edits which doors a reader profile is limited to. Two in-memory lists, selected and not
' selected, back the two list boxes. LoadReaderProfile reads every non-deleted door from the
' database and sorts it into the two lists using the semicolon-separated ID string in the
' settings. SaveReaderProfile writes that string back, or "-1" when the show-all box is checked.
' Move buttons shift doors between the lists, and search boxes filter a list box from its backing
' list after a timer tick. m_bFillingFields keeps SetRecordDirty from being raised while loading.
Imports Ralvaria.Forms

Public Class frmRdDoors
	Implements ISubReaderProfileSettings

	''' <summary>
	''' Backing lists always hold every door in each group, while the list boxes may show only the
	''' subset matching the search text.
	''' </summary>
	Dim m_lstTempDoorsNotSelected As New List(Of ItemWithID)
	Dim m_lstTempDoorsSelected As New List(Of ItemWithID)
	Dim m_bSelectedFiltered As Boolean = False
	Dim m_bNotSelectedFiltered As Boolean = False

	''' <summary>
	''' True during LoadReaderProfile, so that control changes made by code are not reported as user
	''' edits.
	''' </summary>
	Dim m_bFillingFields As Boolean = False

	Public Event SetRecordDirty As ISubReaderProfileSettings.SetRecordDirtyEventHandler Implements ISubReaderProfileSettings.SetRecordDirty

	Public Sub LoadReaderProfile(drProfile As DataRow, settings As Ralvaria.Models.ReaderProfileData) Implements ISubReaderProfileSettings.LoadReaderProfile

		m_bFillingFields = True

		m_lstTempDoorsNotSelected.Clear()
		m_lstTempDoorsSelected.Clear()

		Dim lstDoors As New List(Of Ralvaria.Forms.ItemWithID)
		' IDs are stored as strings so they compare directly with the split setting values, and a
		' null id becomes "-1".
		Dim dt As DataTable = Ralvaria.DatabaseSync.modDatabase.GetDataTableBySQL("SELECT id, name FROM doors WHERE deleted_at IS NULL", Nothing, Nothing, "")
		For Each dr As DataRow In dt.Rows
			lstDoors.Add(New ItemWithID(Ralvaria.Utilities.modGeneral.NullToString(dr("name"), ""), CStr(Ralvaria.Utilities.modGeneral.NullToInteger(dr("id"), -1))))
		Next

		' A blank or "-1" setting means no restriction, so every door starts in the not-selected
		' list and the pickers are disabled.
		If String.IsNullOrWhiteSpace(settings.doors_selected) OrElse settings.doors_selected.Equals("-1") Then
			chkShowAllDoors.Checked = True
			m_lstTempDoorsNotSelected.AddRange(lstDoors)

			EnableControls(False)

		Else
			chkShowAllDoors.Checked = False
			' For example, "3;7" gives {"3","7"}: doors 3 and 7 go to the selected list and the
			' rest to not-selected. Setting IDs that match no current door are dropped.
			Dim sDoors() As String = settings.doors_selected.Split(";"c)
			Dim lstSelectedIDs As New List(Of String)
			lstSelectedIDs.AddRange(sDoors)

			Dim lst As IEnumerable(Of ItemWithID) = From obj In lstDoors Where lstSelectedIDs.Contains(obj.ID)
			Dim lstNot As IEnumerable(Of ItemWithID) = From obj In lstDoors Where Not lstSelectedIDs.Contains(obj.ID)

			' These assignments replace the list instances, which works because the move handlers
			' pass the fields ByRef on each call.
			m_lstTempDoorsSelected = lst.ToList
			m_lstTempDoorsNotSelected = lstNot.ToList

			EnableControls(True)

		End If

		UpdateListBoxes()

		chkSetDoorsBasedOnHandheldGpsLocation.Checked = settings.set_doors_based_on_handheld_gps_location
		' The GPS option can only be changed when the profile has location tracking enabled.
		chkSetDoorsBasedOnHandheldGpsLocation.Enabled = settings.enable_location_tracking

		m_bFillingFields = False

	End Sub

	Private Sub chkShowAllDoors_CheckedChanged(sender As Object, e As EventArgs) Handles chkShowAllDoors.CheckedChanged

		If chkShowAllDoors.Checked Then
			EnableControls(False)
		Else
			EnableControls(True)
		End If

		' Setting Checked in LoadReaderProfile also lands here, and the flag stops that from
		' marking the record dirty.
		If Not m_bFillingFields Then RaiseEvent SetRecordDirty(True)

	End Sub

	Private Sub EnableControls(b As Boolean)

		lstRdDoorsNotSelected.Enabled = b
		lstRdDoorsSelected.Enabled = b

		btnNotSelectedSearch.Enabled = b
		btnSelectedSearch.Enabled = b

		btnRdDoorsDeselectAll.Enabled = b
		btnRdDoorsDeselectOne.Enabled = b
		btnRdDoorsSelectAll.Enabled = b
		btnRdDoorsSelectOne.Enabled = b

		txtNotSelectedSearch.Enabled = b
		txtSelectedSearch.Enabled = b

	End Sub

	Public Sub SaveReaderProfile(updateCommand As System.Data.Common.DbCommand, ByRef settings As Ralvaria.Models.ReaderProfileData) Implements ISubReaderProfileSettings.SaveReaderProfile

		If chkShowAllDoors.Checked Then
			settings.doors_selected = "-1"
		Else
			Dim sDoorsSelected As String = ""
			For Each obj As ItemWithID In m_lstTempDoorsSelected
				sDoorsSelected &= obj.ID & ";"
			Next
			' Trim removes the trailing separator, so doors 3 and 7 give "3;7". An empty selection
			' gives an empty string, which LoadReaderProfile reads back as show all.
			sDoorsSelected = sDoorsSelected.Trim(";"c)
			settings.doors_selected = sDoorsSelected
		End If

		settings.set_doors_based_on_handheld_gps_location = chkSetDoorsBasedOnHandheldGpsLocation.Checked

	End Sub

	Private Sub frmRdDoors_Load(sender As Object, e As EventArgs) Handles Me.Load

	End Sub

	Private Sub btnRdDoorsSelectOne_Click(sender As Object, e As EventArgs) Handles btnRdDoorsSelectOne.Click
		MoveListItems(lstRdDoorsNotSelected, m_lstTempDoorsNotSelected, lstRdDoorsSelected, m_lstTempDoorsSelected, True)
	End Sub

	Private Sub btnRdDoorsSelectAll_Click(sender As Object, e As EventArgs) Handles btnRdDoorsSelectAll.Click
		MoveListItems(lstRdDoorsNotSelected, m_lstTempDoorsNotSelected, lstRdDoorsSelected, m_lstTempDoorsSelected, False)
	End Sub

	Private Sub btnRdDoorsDeselectAll_Click(sender As Object, e As EventArgs) Handles btnRdDoorsDeselectAll.Click
		MoveListItems(lstRdDoorsSelected, m_lstTempDoorsSelected, lstRdDoorsNotSelected, m_lstTempDoorsNotSelected, False)
	End Sub

	Private Sub btnRdDoorsDeselectOne_Click(sender As Object, e As EventArgs) Handles btnRdDoorsDeselectOne.Click
		MoveListItems(lstRdDoorsSelected, m_lstTempDoorsSelected, lstRdDoorsNotSelected, m_lstTempDoorsNotSelected, True)
	End Sub

	''' <summary>
	''' With bSelected True, only highlighted items move. With False, every item currently shown in
	''' lsFrom moves, which is only the filtered ones while a search is active. Each item is moved
	''' in both the list box and its backing list to keep them in step.
	''' </summary>
	Private Sub MoveListItems(lsFrom As ListBox, ByRef lstUnfilteredFrom As List(Of ItemWithID), lsTo As ListBox, ByRef lstUnfilteredTo As List(Of ItemWithID), bSelected As Boolean)

		' Items are copied first, because removing from Items while enumerating SelectedItems or
		' Items would change the collection being walked.
		Dim lst As New List(Of Object)
		Dim SelectedIndex As Integer = -1

		If bSelected Then
			' The last highlighted index is kept so the highlight can land on the item that slides
			' into its place.
			If lsFrom.SelectedIndices.Count > 0 Then SelectedIndex = lsFrom.SelectedIndices(lsFrom.SelectedIndices.Count - 1)
			For Each it As ItemWithID In lsFrom.SelectedItems
				lst.Add(it)
			Next
		Else
			For Each it As ItemWithID In lsFrom.Items
				lst.Add(it)
			Next
		End If

		For Each obj As Object In lst
			lsFrom.Items.Remove(obj)
			lstUnfilteredFrom.Remove(CType(obj, ItemWithID))
			lsTo.Items.Add(obj)
			lstUnfilteredTo.Add(CType(obj, ItemWithID))
		Next

		If lst.Count > 0 Then
			If Not m_bFillingFields Then RaiseEvent SetRecordDirty(True)
			If bSelected AndAlso lsFrom.Items.Count > 0 AndAlso SelectedIndex >= 0 Then
				' For example, with five items, moving index 4 leaves four items, so the index is
				' clamped to 3.
				If SelectedIndex > lsFrom.Items.Count - 1 Then SelectedIndex = lsFrom.Items.Count - 1
				lsFrom.SetSelected(SelectedIndex, True)
			End If
		End If
	End Sub

	Private Sub FilterList(lstbox As ListBox, lst As List(Of ItemWithID), sFilter As String)
		' Matches a case-insensitive substring of each door's display text.
		Dim lstFiltered As List(Of ItemWithID) = (From it As ItemWithID In lst Where it.ToString.IndexOf(sFilter, StringComparison.CurrentCultureIgnoreCase) >= 0).ToList
		lstbox.BeginUpdate()
		lstbox.Items.Clear()
		For Each it As ItemWithID In lstFiltered
			lstbox.Items.Add(it)
		Next
		lstbox.EndUpdate()
	End Sub

	Private Sub UpdateListBoxes()

		lstRdDoorsNotSelected.BeginUpdate()
		lstRdDoorsNotSelected.Items.Clear()
		lstRdDoorsNotSelected.Items.AddRange(m_lstTempDoorsNotSelected.ToArray)
		lstRdDoorsNotSelected.EndUpdate()

		lstRdDoorsSelected.BeginUpdate()
		lstRdDoorsSelected.Items.Clear()
		lstRdDoorsSelected.Items.AddRange(m_lstTempDoorsSelected.ToArray)
		lstRdDoorsSelected.EndUpdate()

	End Sub

	Private Sub txtNotSelectedSearch_TextChanged(sender As Object, e As EventArgs) Handles txtNotSelectedSearch.TextChanged
		' Filtering waits for the timer tick instead of running on each keystroke, and the tick
		' handler turns the timer off so it filters once.
		NotSelectedTimer.Enabled = True
	End Sub

	Private Sub txtSelectedSearch_TextChanged(sender As Object, e As EventArgs) Handles txtSelectedSearch.TextChanged
		SelectedTimer.Enabled = True
	End Sub

	Private Sub NotSelectedTimer_Tick(sender As Object, e As EventArgs) Handles NotSelectedTimer.Tick
		NotSelectedTimer.Enabled = False
		FilterNotSelected()
	End Sub

	Private Sub SelectedTimer_Tick(sender As Object, e As EventArgs) Handles SelectedTimer.Tick
		SelectedTimer.Enabled = False
		FilterSelected()
	End Sub

	Private Sub FilterSelected()
		' Blank search text restores the full backing list.
		If String.IsNullOrWhiteSpace(txtSelectedSearch.Text) Then
			lstRdDoorsSelected.Items.Clear()
			lstRdDoorsSelected.Items.AddRange(m_lstTempDoorsSelected.ToArray)
		Else
			FilterList(lstRdDoorsSelected, m_lstTempDoorsSelected, txtSelectedSearch.Text)
		End If

	End Sub

	Private Sub FilterNotSelected()
		If String.IsNullOrWhiteSpace(txtNotSelectedSearch.Text) Then
			lstRdDoorsNotSelected.Items.Clear()
			lstRdDoorsNotSelected.Items.AddRange(m_lstTempDoorsNotSelected.ToArray)
		Else
			FilterList(lstRdDoorsNotSelected, m_lstTempDoorsNotSelected, txtNotSelectedSearch.Text)
		End If
	End Sub

End Class
