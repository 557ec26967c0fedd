Imports System.Globalization
Imports Ralvaria.Models
Imports Ralvaria.Utilities

Partial Public Class Bosch5SyncClass

    Private Function MapCompany(QUERY As ACEQuery) As BaseData
        Dim cvId As New ACEColumnValue
        Dim cvName As New ACEColumnValue
        QUERY.GetRowData("companyid", cvId)
        QUERY.GetRowData("name", cvName)
        Return New CompanyData With {.external_id = cvId.value, .name = cvName.value, .external_data = getExternalUpdatedOrCreatedAt(QUERY)}
    End Function

    Private Function MapZone(QUERY As ACEQuery) As BaseData
        Dim cvId As New ACEColumnValue
        Dim cvName As New ACEColumnValue
        Dim cvDescription As New ACEColumnValue
        QUERY.GetRowData("areaid", cvId)
        QUERY.GetRowData("name", cvName)
        QUERY.GetRowData("description", cvDescription)
        Return New ZoneData With {.external_id = cvId.value, .name = cvName.value, .description = cvDescription.value, .external_data = getExternalUpdatedOrCreatedAt(QUERY)}
    End Function

    ' A row of currentaccessstate: the person (persid) is in the area (areaid) since accesstime; Nothing for an
    ' area not synced as a zone. 009's BoschSyncClass maps its rows here too.
    Public Shared Function MapUserLastZone(QUERY As ACEQuery, htZones As Hashtable, sPrefix As String) As BaseData
        Dim cvPersId As New ACEColumnValue
        Dim cvAreaId As New ACEColumnValue
        Dim cvTime As New ACEColumnValue
        QUERY.GetRowData("persid", cvPersId)
        QUERY.GetRowData("areaid", cvAreaId)
        QUERY.GetRowData("accesstime", cvTime)
        If String.IsNullOrEmpty(cvPersId.value) OrElse Not htZones.ContainsKey(sPrefix & cvAreaId.value) Then Return Nothing
        Dim ud As New UserLastZoneData With {.external_id = sPrefix & cvPersId.value, .current_zone_id = CInt(htZones(sPrefix & cvAreaId.value))}
        If Not String.IsNullOrEmpty(cvTime.value) Then
            ud.current_zone_timestamp = Date.ParseExact(cvTime.value, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
            ud.last_seen_timestamp = ud.current_zone_timestamp
        End If
        Return ud
    End Function

    ' A row of the ACE photos query (PERSID, IMAGE, DATECREATED, DATEUPDATED).
    Private Function MapPictureFromDB(dr As DataRow) As PictureData
        If IsDBNull(dr("IMAGE")) Then Return Nothing
        Dim baImage As Byte() = CType(dr("IMAGE"), Byte())
        Dim sId As String = NullToString(dr("PERSID"), "")
        Return New PictureData With {.picture = baImage, .picture_size = baImage.Length, .employee_no = sId, .external_id = sId,
                                     .external_data = If(IsDBNull(dr("DATEUPDATED")), dr("DATECREATED"), dr("DATEUPDATED"))}
    End Function

    ' An event line of the ACE event distribution: "dd.MM.yy-HH:mm:ss.fff /<kind> key=value|key=value|...".
    ' The event number (id) moves last_event on (bSuccess); a line naming a card (cardno) on a device (devid)
    ' becomes a badge activity of its person (persid) and card (cardid), granted when state is 1.
    Private Function MapActivity(sMessage As String, ByRef bSuccess As Boolean) As ActivityData
        Return MapActivity(sMessage, m_lLastEvent, bSuccess, Function(sTable) GetTableMappingsIntoHashTable(sTable), m_sIDPrefix)
    End Function

    ' The same for 009's BoschSyncClass, with its last event number and table mappings.
    Public Shared Function MapActivity(sMessage As String, ByRef lLastEvent As Long, ByRef bSuccess As Boolean, getMappings As Func(Of String, Hashtable), sPrefix As String) As ActivityData
        bSuccess = False
        Dim sLine As String = sMessage.Trim()
        Dim iSlash As Integer = sLine.IndexOf(" /")
        If iSlash < 0 Then Return Nothing
        Dim iSpace As Integer = sLine.IndexOf(" ", iSlash + 2)
        Dim htValues As New Hashtable(StringComparer.OrdinalIgnoreCase)
        If iSpace > 0 Then
            For Each sPair In sLine.Substring(iSpace + 1).Split("|"c)
                Dim iEq As Integer = sPair.IndexOf("=")
                If iEq > 0 Then htValues(sPair.Substring(0, iEq).Trim()) = sPair.Substring(iEq + 1).Trim()
            Next
        End If
        Dim lId As Long
        If Long.TryParse(htValues("id"), lId) AndAlso lId > lLastEvent Then
            lLastEvent = lId
            bSuccess = True
        End If
        If String.IsNullOrEmpty(htValues("cardno")) OrElse String.IsNullOrEmpty(htValues("devid")) Then Return Nothing
        Dim dtTime As Date
        If Not Date.TryParseExact(sLine.Substring(0, iSlash), "dd.MM.yy-HH:mm:ss.fff", CultureInfo.InvariantCulture, DateTimeStyles.None, dtTime) Then dtTime = Now
        Dim htUsers = getMappings("users")
        Dim htBadges = getMappings("badges")
        Dim htReaders = getMappings("readers")
        Return New BadgeActivityData With {.external_id = htValues("id"), .badge_no = htValues("cardno"), .timestamp = dtTime,
                                           .entry_granted = (htValues("state") = "1"), .full_text = sLine,
                                           .user_id = CInt(htUsers(sPrefix & htValues("persid"))), .badge_id = CInt(htBadges(sPrefix & htValues("cardid"))),
                                           .reader_id = CInt(htReaders(sPrefix & htValues("devid")))}
    End Function

End Class
