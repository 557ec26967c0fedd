Imports System.Reflection

Public Module modDataManagerClasses

    ''' <summary>The public instance fields of a record type, its base types' included (a record keeps one field per column).</summary>
    Public Function BuildFieldInfoFromObject(t As Type) As List(Of FieldInfo)
        Return t.GetFields(BindingFlags.Public Or BindingFlags.Instance).ToList()
    End Function

End Module
