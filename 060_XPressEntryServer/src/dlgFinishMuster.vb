' Dialog that asks for a muster name and description, or lets the user pick an existing muster to
' append to. Callers go through ShowFinishMusterDialog, which stores the muster list and default
' texts before showing the form. Load then fills the combo and text boxes from them. After the
' dialog closes, the method returns either the chosen existing MusterData or a new one built from
' the text boxes.
Imports Ralvaria.Forms
Imports Ralvaria.Models

Public Class dlgFinishMuster
    Inherits frmRTLBase

    Private m_lstMusters As List(Of MusterData) = Nothing
    Private sMusterName As String = ""
    Private sMusterDesc As String = ""


    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' The dialog stays open until the name has at least 4 characters. When appending, the box
        ' holds the selected muster's name, so that name is checked too.
        If txtMusterName.Text.Length < 4 Then
            MsgBox("Must Enter a Muster Name(min length 4)")
        Else
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Checking the box with an empty combo unchecks it again at once. Unchecking sets the
    ''' selection to -1, which blanks both text boxes through SelectedIndexChanged.
    ''' </summary>
    Private Sub chkAppendItemsToExistingMuster_CheckedChanged(sender As Object, e As EventArgs) Handles chkAppendItemsToExistingMuster.CheckedChanged
        If chkAppendItemsToExistingMuster.Checked Then
            If cboExistingMusters.Items.Count > 0 Then
                txtMusterDescription.Enabled = False
                txtMusterName.Enabled = False
                ' Selecting the first item fires SelectedIndexChanged, which copies that muster
                ' into the disabled text boxes.
                If cboExistingMusters.SelectedIndex < 0 Then cboExistingMusters.SelectedIndex = 0
                cboExistingMusters.Enabled = True
            Else
                chkAppendItemsToExistingMuster.Checked = False
            End If
        Else
            txtMusterDescription.Enabled = True
            txtMusterName.Enabled = True
            cboExistingMusters.SelectedIndex = -1
            cboExistingMusters.Enabled = False
        End If
    End Sub

    Private Sub cboExistingMusters_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboExistingMusters.SelectedIndexChanged
        If cboExistingMusters.SelectedIndex >= 0 Then
            ' Each combo item wraps the MusterData it was built from in Load.
            Dim mdata As MusterData = CType(cboExistingMusters.SelectedItem, ItemWithIDAndBaseData).data
            txtMusterDescription.Text = mdata.description
            txtMusterName.Text = mdata.name
        Else
            txtMusterDescription.Text = ""
            txtMusterName.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' mdOut is filled whatever the result, including Cancel. An id of -1 marks a new muster rather
    ''' than an existing one.
    ''' </summary>
    Public Function ShowFinishMusterDialog(ByVal lstMusters As List(Of MusterData), ByVal sName As String, ByVal sDesc As String, ByRef mdOut As MusterData) As DialogResult
        m_lstMusters = lstMusters
        sMusterName = sName
        sMusterDesc = sDesc
        Dim drRes As DialogResult = Me.ShowDialog()
        ' An existing muster is returned only when append is checked and an item is selected.
        If cboExistingMusters.SelectedIndex >= 0 AndAlso chkAppendItemsToExistingMuster.Checked Then
            mdOut = cboExistingMusters.SelectedItem.data
        Else
            mdOut = New MusterData
            mdOut.name = txtMusterName.Text
            mdOut.description = txtMusterDescription.Text
            mdOut.id = -1
        End If
        Return drRes

    End Function

    Private Sub dlgFinishMuster_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If m_lstMusters IsNot Nothing Then
            cboExistingMusters.Items.Clear()
            For Each m In m_lstMusters
                cboExistingMusters.Items.Add(New ItemWithIDAndBaseData(m.name, CStr(m.id), m))
            Next

        End If

        chkAppendItemsToExistingMuster.Checked = False
        ' The append option is offered only when at least one existing muster was loaded.
        chkAppendItemsToExistingMuster.Enabled = (cboExistingMusters.Items.Count > 0)
        cboExistingMusters.Enabled = False
        txtMusterName.Text = sMusterName
        txtMusterDescription.Text = sMusterDesc

    End Sub
End Class
