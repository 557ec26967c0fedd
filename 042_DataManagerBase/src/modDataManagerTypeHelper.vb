' Lists a type's writable public property names and public field names, optionally drops the
' shared id, external_id and timestamp names, and returns them sorted.
Imports Ralvaria.Models
Imports Ralvaria.Utilities

Public Module modDataManagerTypeHelper
    Public Function GetFieldsForDataType(t As Type, Optional bIncludeProperties As Boolean = True, Optional bRemoveGeneric As Boolean = True) As List(Of String)
        Dim lr As New List(Of String)
        If bIncludeProperties Then
            For Each prop In t.GetProperties
                If prop.CanWrite Then lr.Add(prop.Name)
            Next
        End If
        For Each field In t.GetFields
            lr.Add(field.Name)
        Next
        If bRemoveGeneric Then
            If lr.Contains("external_id") Then lr.Remove("external_id")
            If lr.Contains("id") Then lr.Remove("id")
            If lr.Contains("created_at") Then lr.Remove("created_at")
            If lr.Contains("updated_at") Then lr.Remove("updated_at")
            If lr.Contains("deleted_at") Then lr.Remove("deleted_at")
        End If
        ' Sorting uses the default string comparer, so the order is alphabetical by the current
        ' culture rather than declaration order.
        lr.Sort()
        Return lr
    End Function
End Module
