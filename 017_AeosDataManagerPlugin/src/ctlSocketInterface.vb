' Edits one socket interface entry: the constructor fills the card-type list from badge types and
' presets the IP, LoadData overwrites the fields from a saved model, and GetData rebuilds a model
' from them. LoadData selects among the constructor's card types, so it must come after
' construction.
Imports System.ComponentModel
Imports Ralvaria.Forms
Imports Ralvaria.Models

Public Class ctlSocketInterface

    Private m_lstDoors As List(Of DoorData) = Nothing
    Private m_lstReaders As List(Of ReaderData) = Nothing

    Public Sub New(lstBadgeTypes As List(Of BadgeTypeData), sIPAddress As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        cboCardType.Items.Clear()
        For Each BadgeType As BadgeTypeData In lstBadgeTypes
            ' Badge types whose id converts to an empty string are left out of the list.
            If Not String.IsNullOrEmpty(CStr(BadgeType.id)) Then cboCardType.Items.Add(New ItemWithID(BadgeType.name, CStr(BadgeType.id)))
        Next

        txtAEPUIp.Text = sIPAddress
    End Sub

    Public Sub LoadData(socketData As SocketInterfaceModel)
        If socketData Is Nothing Then
            ' With no model, the IP set by the constructor stays in place.
            Return
        End If

        txtAEPUIp.Text = socketData.AEPUIp
        txtAEPUName.Text = socketData.AEPUName
        txtAEPUPort.Text = socketData.AEPUPort
        txtAEPUUsername.Text = socketData.AEPUUsername
        txtAEPUPassword.Text = socketData.AEPUPassword
        txtIdentifierTypePrefix.Text = socketData.IdentifierTypePrefix

        ItemWithID.SetComboEntry(cboCardType, CInt(socketData.CardType), False)
    End Sub

    Public Function GetData() As SocketInterfaceModel
        ' Card type, name and IP are required; the other fields may be blank.
        If cboCardType.SelectedItem Is Nothing OrElse String.IsNullOrWhiteSpace(txtAEPUName.Text) OrElse String.IsNullOrWhiteSpace(txtAEPUIp.Text) Then
            Return Nothing
        End If
        Return New SocketInterfaceModel(txtAEPUIp.Text, txtAEPUName.Text, txtAEPUPort.Text, txtAEPUUsername.Text, txtAEPUPassword.Text, txtIdentifierTypePrefix.Text, CStr(cboCardType.SelectedItem.ID))
    End Function

    Private Sub btnRemovePanel_Click(sender As Object, e As EventArgs) Handles btnRemovePanel.Click
        ' Disposing the control also removes it from its parent, so the panel disappears.
        MyBase.Dispose()
    End Sub

End Class
