' Shows one sync-list row as a combo of every LISTS value except ALL, a Partial check box and a
' remove button, and exposes the chosen table and flag as read-only properties. Any change to the
' combo or check box raises RecordDirty. The remove button detaches the control from its parent,
' then raises TablePanelRemoved and RecordDirty.
Imports DataManagerBase.modDataManagerEnums

''' <summary>
''' One row of the custom sync list: the table to sync, whether the sync is partial, and a button that
''' takes the row out of its panel.
''' </summary>
Public Class ctlSingleTable
    Inherits UserControl

    Public Event TablePanelRemoved()
    Public Event RecordDirty()

    Private WithEvents cboTable As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 200}
    Private WithEvents chkPartial As New CheckBox With {.Text = "Partial", .AutoSize = True}
    Private WithEvents btnRemove As New Button With {.Text = "X", .Width = 30}

    Public Sub New()
        Dim flp As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = False}
        flp.Controls.AddRange(New Control() {cboTable, chkPartial, btnRemove})
        Controls.Add(flp)
        Size = New Size(330, 32)
        ' The blank first entry has ID -1, so Table yields LISTS value -1 until a real table is
        ' picked.
        cboTable.Items.Add(New Ralvaria.Forms.ItemWithID("", -1))
        For Each eList As LISTS In [Enum].GetValues(GetType(LISTS))
            If eList <> LISTS.ALL Then cboTable.Items.Add(New Ralvaria.Forms.ItemWithID(eList.ToString(), CInt(eList)))
        Next
        cboTable.SelectedIndex = 0
    End Sub

    Public Sub New(eTable As LISTS, bPartial As Boolean, lstArgs As List(Of String))
        Me.New()
        Ralvaria.Forms.ItemWithID.SetComboEntry(cboTable, CInt(eTable), False)
        chkPartial.Checked = bPartial
    End Sub

    Public ReadOnly Property Table As LISTS
        Get
            Return CType(CInt(Ralvaria.Forms.ItemWithID.GetComboIDValue(cboTable, -1)), LISTS)
        End Get
    End Property

    Public ReadOnly Property IsPartial As Boolean
        Get
            Return chkPartial.Checked
        End Get
    End Property

    Private Sub Changed(sender As Object, e As EventArgs) Handles cboTable.SelectedIndexChanged, chkPartial.CheckedChanged
        RaiseEvent RecordDirty()
    End Sub

    Private Sub btnRemove_Click(sender As Object, e As EventArgs) Handles btnRemove.Click
        ' The row is removed before the events are raised, so their handlers already see the panel
        ' without it.
        If Parent IsNot Nothing Then Parent.Controls.Remove(Me)
        RaiseEvent TablePanelRemoved()
        RaiseEvent RecordDirty()
    End Sub
End Class
