''' <summary>
''' A WinForms user control that edits one IP badge interface entry. The constructor fills the
''' card-type list from the given badge types, keeps the door and reader lists, and selects the
''' first IP badge type. Each change of the IP badge type refills the door-or-reader list from the
''' matching kept list, so the type has to be set before a door or reader can be chosen. LoadData
''' copies a saved model into the controls, and GetData builds a new model from them. The control
''' disposes itself when its remove button is clicked, or when LoadData gets a badge type that is
''' not in the list.
''' </summary>
Public Class ctlIPBadgeSelection
    ''' <summary>
    ''' Both lists are kept here so the type-change handler can rebuild the door-or-reader combo
    ''' each time it runs.
    ''' </summary>
    Dim m_lstDoors As List(Of Ralvaria.Models.DoorData) = Nothing
    Dim m_lstReaders As List(Of Ralvaria.Models.ReaderData) = Nothing

    Public Sub New(sIPAddress As String, lstBadgeTypes As List(Of Ralvaria.Models.BadgeTypeData), lstDoors As List(Of Ralvaria.Models.DoorData), lstReaders As List(Of Ralvaria.Models.ReaderData))
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        '
        m_lstDoors = lstDoors
        m_lstReaders = lstReaders
        '
        cboCardType.Items.Clear()
        For Each badgeType As Ralvaria.Models.BadgeTypeData In lstBadgeTypes
            ' Badge types whose id converts to Nothing or an empty string are left out of the
            ' card-type list.
            If (Not String.IsNullOrEmpty(CStr(badgeType.id))) Then
                cboCardType.Items.Add(New Ralvaria.Forms.ItemWithID(badgeType.name, CStr(badgeType.id)))
            End If
        Next
        chkASCII.Checked = False
        ' Setting index 0 raises SelectedIndexChanged, which fills cboDoorOrReader, so the
        ' designer list needs at least one item.
        cboIPBadgeType.SelectedIndex = 0
        txtIPAddress.Text = sIPAddress
    End Sub

    Public Sub LoadData(ipBadgeInterfaceModel As IPBadgeInterfaceModel)
        If ipBadgeInterfaceModel Is Nothing Then Exit Sub
        '
        For k As Integer = 0 To cboIPBadgeType.Items.Count - 1
            Dim sText As String = CStr(cboIPBadgeType.Items(k))
            If ipBadgeInterfaceModel.IPBadgeType = sText Then
                cboIPBadgeType.SelectedIndex = k
                Exit For
            End If
        Next k
        ' With no match, the constructor's index 0 stays selected and its text differs from the
        ' model's, so the control disposes itself and loads nothing else.
        If (cboIPBadgeType.SelectedIndex < 0 OrElse CStr(cboIPBadgeType.SelectedItem) <> ipBadgeInterfaceModel.IPBadgeType) Then
            Dispose()
            Return
        End If
        '
        Ralvaria.Forms.ItemWithID.SetComboEntry(cboCardType, CInt(ipBadgeInterfaceModel.CardType), False)
        Ralvaria.Forms.ItemWithID.SetComboEntry(cboDoorOrReader, CInt(ipBadgeInterfaceModel.DoorOrReader), False)
        chkASCII.Checked = ipBadgeInterfaceModel.ASCII
        txtIPAddress.Text = ipBadgeInterfaceModel.IPAddress
        ' A NumericUpDown throws if the value falls outside its Minimum and Maximum.
        nudPort.Value = CDec(ipBadgeInterfaceModel.Port)
        txtIdentifierTypePrefix.Text = ipBadgeInterfaceModel.IdentifierTypePrefix
        nudPadZeroesToLength.Value = ipBadgeInterfaceModel.PadZeroesLength
    End Sub

    Public Function GetData() As IPBadgeInterfaceModel
        ' Only the three selections and the IP address are required, so callers must handle a
        ' Nothing result.
        If cboIPBadgeType.SelectedItem Is Nothing OrElse
           cboCardType.SelectedItem Is Nothing OrElse
           cboDoorOrReader.SelectedItem Is Nothing OrElse
           String.IsNullOrWhiteSpace(txtIPAddress.Text) Then
            Return Nothing
        End If
        '
        Return New IPBadgeInterfaceModel(cboIPBadgeType.SelectedItem.ToString(),
                                         CStr(cboDoorOrReader.SelectedItem.ID), chkASCII.Checked,
                                         txtIPAddress.Text, CStr(nudPort.Value), CStr(cboCardType.SelectedItem.ID),
                                         txtIdentifierTypePrefix.Text,
                                         Convert.ToInt32(nudPadZeroesToLength.Value))
    End Function

    ' When ENTRY or EXIT is selected then a door is selected, when MUSTER is selected then a reader is selected
    Private Sub cboIPBadgeType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboIPBadgeType.SelectedIndexChanged
        If (cboIPBadgeType.SelectedItem.ToString() = "ENTRY" Or cboIPBadgeType.SelectedItem.ToString() = "EXIT") Then
            lblReaderOrDoor.Text = "Door"
            ' Clearing the list drops the earlier door or reader choice, so one must be picked
            ' again after each type change.
            cboDoorOrReader.Items.Clear()

            For Each door As Ralvaria.Models.DoorData In m_lstDoors
                cboDoorOrReader.Items.Add(New Ralvaria.Forms.ItemWithID(door.name, CStr(door.id)))
            Next
        Else
            lblReaderOrDoor.Text = "Reader"
            cboDoorOrReader.Items.Clear()

            For Each reader As Ralvaria.Models.ReaderData In m_lstReaders
                cboDoorOrReader.Items.Add(New Ralvaria.Forms.ItemWithID(reader.name, CStr(reader.id)))
            Next
        End If
    End Sub

    Private Sub btnRemovePanel_Click(sender As Object, e As EventArgs) Handles btnRemovePanel.Click
        Dispose()
    End Sub

    Private Sub chkASCII_CheckedChanged(sender As Object, e As EventArgs) Handles chkASCII.CheckedChanged

    End Sub

    Private Sub lblCardType_Click(sender As Object, e As EventArgs) Handles lblCardType.Click

    End Sub
End Class
