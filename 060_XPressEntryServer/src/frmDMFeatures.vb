' Builds a read-only grid that shows, for each data manager type, which sync and messaging
' features it reports. The constructor sorts the given list and fills a DataTable with one row per
' entry. AddRowForDMFeature finds a static GetDMFeatures method on the entry's type by reflection
' and writes "Yes" or "No" into each feature column. The CellFormatting handler then colours those
' cells green or pink.
Imports System.Reflection
Imports DataManagerBase.modDataManagerEnums

Public Class frmDMFeatures

    Public Sub New(lstDM As List(Of KeyValuePair(Of Integer, Type)))
        InitializeComponent()
        ' Orders rows by the enum name as it is displayed. For example, a key whose name is A_B
        ' sorts and shows as "A B".
        lstDM = (From x In lstDM Order By DirectCast(x.Key, DATAMANAGER_TYPE).ToString.Replace("_", " ")).ToList
        Me.dgvFeatures.Rows.Clear()

        Dim dt As New DataTable
        ' Each DataTable column is named after a grid column's DataPropertyName, so binding at the
        ' end puts each value under its matching grid column.
        dt.Columns.Add(New DataColumn(colName.DataPropertyName))
        dt.Columns.Add(New DataColumn(colFull.DataPropertyName))
        dt.Columns.Add(New DataColumn(colPartial.DataPropertyName))
        dt.Columns.Add(New DataColumn(colActivity.DataPropertyName))
        dt.Columns.Add(New DataColumn(colOccupancy.DataPropertyName))
        dt.Columns.Add(New DataColumn(colCustom.DataPropertyName))
        dt.Columns.Add(New DataColumn(colSendActivities.DataPropertyName))
        dt.Columns.Add(New DataColumn(colSWEvents.DataPropertyName))
        dt.Columns.Add(New DataColumn(colDBQueue.DataPropertyName))
        dt.Columns.Add(New DataColumn(colSendXPERecords.DataPropertyName))
        dt.Columns.Add(New DataColumn(colMSMQ.DataPropertyName))
        For Each dm In lstDM
            Dim dr As DataRow = dt.NewRow
            AddRowForDMFeature(dr, dm)
            dt.Rows.Add(dr)
        Next
        Me.dgvFeatures.DataSource = dt
    End Sub

    ''' <summary>
    ''' Returns the row with the name set and only the reported features filled in. Columns for
    ''' unreported features stay DBNull.
    ''' </summary>
    Private Function AddRowForDMFeature(ByRef dr As DataRow, dm As KeyValuePair(Of Integer, Type)) As DataRow
        Dim dmt As DATAMANAGER_TYPE = dm.Key
        Dim t As Type = dm.Value
        dr.Item(colName.DataPropertyName) = dmt.ToString.Replace("_", " ")
        dim ds as Hashtable = nothing
        if (t isnot nothing)
            ' Looks for a public static GetDMFeatures on the type, then its base type, then the
            ' base type's base. The type itself is passed as the only argument.
            Dim checkMethod As MethodInfo = t.GetMethod("GetDMFeatures", BindingFlags.Static Or BindingFlags.Public)
            If checkMethod Is Nothing Then
                checkMethod = t.BaseType.GetMethod("GetDMFeatures", BindingFlags.Static Or BindingFlags.Public)
                If checkMethod Is Nothing Then
                    If (t.BaseType.BaseType isnot nothing)
                        checkMethod = t.BaseType.BaseType.GetMethod("GetDMFeatures", BindingFlags.Static Or BindingFlags.Public)
                    End If
                End If
            End If
            If checkMethod IsNot Nothing Then
                ' The result is taken as a Hashtable. If no method was found, ds stays Nothing and
                ' the row shows only the name.
                ds = checkMethod.Invoke(Nothing, {t})
            End If
        end if
        If(ds isnot Nothing)
            ' Keys are read as DM_FEATURES and values as Boolean. Any key not listed below is
            ' ignored.
            For Each k As DM_FEATURES In ds.Keys
                Select Case k
                    Case DM_FEATURES.ACTIVITY_SYNC
                        SetCellToValue(dr.Item(colActivity.DataPropertyName), ds.Item(k))
                    Case DM_FEATURES.CUSTOM_SYNC
                        SetCellToValue(dr.Item(colCustom.DataPropertyName), ds.Item(k))
                    Case DM_FEATURES.DATABASE_QUEUE
                        SetCellToValue(dr.Item(colDBQueue.DataPropertyName), ds.Item(k))
                    Case DM_FEATURES.FULL_SYNC
                        SetCellToValue(dr.Item(colFull.DataPropertyName), ds.Item(k))
                    Case DM_FEATURES.MESSAGE_QUEUE
                        SetCellToValue(dr.Item(colMSMQ.DataPropertyName), ds.Item(k))
                    Case DM_FEATURES.OCCUPANCY_SYNC
                        SetCellToValue(dr.Item(colOccupancy.DataPropertyName), ds.Item(k))
                    Case DM_FEATURES.SEND_XPE_RECORDS
                        SetCellToValue(dr.Item(colSendXPERecords.DataPropertyName), ds.Item(k))
                    Case DM_FEATURES.PARTIAL_SYNC
                        SetCellToValue(dr.Item(colPartial.DataPropertyName), ds.Item(k))
                    Case DM_FEATURES.SEND_ACTIVITIES_TO_DM
                        SetCellToValue(dr.Item(colSendActivities.DataPropertyName), ds.Item(k))
                    Case DM_FEATURES.SOFTWARE_EVENTS
                        SetCellToValue(dr.Item(colSWEvents.DataPropertyName), ds.Item(k))
                End Select
            Next
        End If
        Return dr
    End Function

    ''' <summary>
    ''' c is ByRef, so VB copies the assigned text back into the DataRow item passed by the caller.
    ''' </summary>
    Private Sub SetCellToValue(ByRef c As Object, bval As Boolean)
        If (bval) Then
            c = "Yes"
        Else
            c = "No"
        End If
    End Sub

    Private Sub dgvFeatures_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) Handles dgvFeatures.CellFormatting
        ' Colours cells from grid column index 1 onward. DBNull cells do not equal "Yes", so they
        ' turn pink just like "No".
        If (e.ColumnIndex >= 1) Then
            If (e.Value.Equals("Yes")) Then
                e.CellStyle.BackColor = Color.LimeGreen
            Else
                e.CellStyle.BackColor = Color.Pink
            End If
        End If
    End Sub
End Class
