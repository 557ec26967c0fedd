' A modal role picker loads every roles row without a deleted_at value into the left list,
' preloads the right list with the roles whose IDs are in a comma-separated string, and returns
' the right list's items. The shared function works on the form's default instance and sets the ID
' string and label before ShowDialog, because the Load handler reads that string. Only Accept
' fills m_lIwi; any other dialog result returns Nothing.
Imports Ralvaria.Forms
Imports Ralvaria.DatabaseSync

Public Class frmRolesForNC

    Private m_lIwi As List(Of ItemWithID) = Nothing
    Private m_sRoleIDs As String = ""
    Public Shared Function GetfrmRolesForNC(ByRef sRoleIDs As String, ByVal sUDFName As String) As List(Of ItemWithID)
        'set the form vars
        frmRolesForNC.m_sRoleIDs = sRoleIDs

        'set the labels
        frmRolesForNC.lblRolesThatUse.Text = "Roles that use " & sUDFName

        'get the results
        Dim dr As DialogResult = frmRolesForNC.ShowDialog

        ' Cancel or closing the window any other way returns Nothing, even though the default
        ' instance still holds a list from an earlier Accept.
        If dr <> Windows.Forms.DialogResult.OK Then frmRolesForNC.m_lIwi = Nothing

        Return frmRolesForNC.m_lIwi

    End Function
    Private Sub frmRolesForNC_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim sSql As String = "SELECT id, name FROM roles WHERE deleted_at IS NULL"
        Me.lbAllRoles.Items.Clear()
        Dim dt As System.Data.DataTable = GetDataTableBySQL(sSql, Nothing, Nothing, "")
        ' If no table comes back, both lists stay empty and no roles are preselected.
        If dt IsNot Nothing Then
            For Each dr As DataRow In dt.Rows
                Me.lbAllRoles.Items.Add(New ItemWithID(dr("name"), dr("id")))
            Next
        End If

        'now add the roles we wish to move
        Dim lIDs As New List(Of String)
        Me.lbRolesToUse.Items.Clear()
        If Not String.IsNullOrEmpty(m_sRoleIDs) Then
            ' IDs that match no loaded role are dropped, and lIDs makes a repeated ID, such as
            ' "3,3", add its role only once.
            Dim as1() As String = m_sRoleIDs.Split(",")
            For Each s As String In as1
                If lIDs.Contains(s) Then Continue For
                For Each iwi As ItemWithID In Me.lbAllRoles.Items
                    If iwi.ID = s Then
                        lIDs.Add(s)
                        Me.lbRolesToUse.Items.Add(iwi)
                        Exit For
                    End If
                Next
            Next
        End If

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        m_lIwi = Nothing
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub btnAccept_Click(sender As Object, e As EventArgs) Handles btnAccept.Click
        Dim sIDs As String = ""
        ' The list is cleared rather than replaced, so earlier results are never merged with new
        ' ones.
        If m_lIwi Is Nothing Then
            m_lIwi = New List(Of ItemWithID)
        Else
            m_lIwi.Clear()
        End If
        For Each iwi As ItemWithID In Me.lbRolesToUse.Items
            m_lIwi.Add(iwi)
        Next
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnRight_Click(sender As Object, e As EventArgs) Handles btnRight.Click
        If lbAllRoles.SelectedItems IsNot Nothing Then
            For Each iwi As ItemWithID In lbAllRoles.SelectedItems
                'is this already in the lbRolesToUse
                Dim bPresent As Boolean = False
                ' Matching is by ID, so pressing the button twice adds no duplicate.
                For Each iwi2 As ItemWithID In Me.lbRolesToUse.Items
                    If iwi.ID = iwi2.ID Then
                        bPresent = True
                        Exit For
                    End If
                Next
                If Not bPresent Then Me.lbRolesToUse.Items.Add(iwi)
            Next
        End If
    End Sub

    Private Sub btnLeft_Click(sender As Object, e As EventArgs) Handles btnLeft.Click
        ' Going backward keeps unvisited indexes valid: removing index 1 of 3 shifts only index 2,
        ' which has already been checked.
        For i As Integer = Me.lbRolesToUse.Items.Count - 1 To 0 Step -1
            If Me.lbRolesToUse.GetSelected(i) Then
                Me.lbRolesToUse.Items.RemoveAt(i)
            End If
        Next


    End Sub
End Class
