''' <summary>
''' Orders TreeNode items for sorting: a node whose Name contains "general" in any letter case goes
''' first, and all other nodes are ordered by their Text.
''' </summary>
Public Class NodeSorter
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer _
    Implements IComparer.Compare

        Dim tx As TreeNode = CType(x, TreeNode)
        Dim ty As TreeNode = CType(y, TreeNode)

        'Exception for general
        If tx.Name.ToLower.Contains("general") Then Return -1
        If ty.Name.ToLower.Contains("general") Then Return 1
        ' The string comparison follows the file's Option Compare setting, either binary or text.
        If tx.Text < ty.Text Then
            Return -1
        ElseIf tx.Text > ty.Text Then
            Return 1
        Else
            Return 0
        End If

    End Function
End Class
