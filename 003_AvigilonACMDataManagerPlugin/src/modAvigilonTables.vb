Imports DataManagerBase

' The sync state of each list: UpdateTables/UpdatePartialTables mark the lists they are syncing busy.
Public Module modAvigilonTables
    Public Class cTableState
        Public m_listEnum As modDataManagerEnums.LISTS
        Public m_busy As Boolean
    End Class

    Public g_Tables As List(Of cTableState) = [Enum].GetValues(GetType(modDataManagerEnums.LISTS)).Cast(Of modDataManagerEnums.LISTS).Select(Function(l) New cTableState With {.m_listEnum = l}).ToList()
End Module
