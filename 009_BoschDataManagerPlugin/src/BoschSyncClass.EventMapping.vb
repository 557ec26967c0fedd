Imports Ralvaria.Models
Imports Ralvaria.Utilities

Partial Public Class BoschSyncClass

    ' A row of currentaccessstate and a line of the ACE event distribution are read as 011's Bosch5SyncClass reads them.
    Private Function MapUserLastZone(QUERY As ACEQuery, htZones As Hashtable) As BaseData
        Return Bosch5SyncClass.MapUserLastZone(QUERY, htZones, m_sIDPrefix)
    End Function

    Private Function MapActivity(sMessage As String, ByRef bSuccess As Boolean) As ActivityData
        Return Bosch5SyncClass.MapActivity(sMessage, m_lLastEvent, bSuccess, Function(sTable) GetTableMappingsIntoHashTable(sTable), m_sIDPrefix)
    End Function

End Class
