' Turns Paxton user views, query rows for areas, peripherals and access levels, and timezone
' id-name pairs into local user, zone, reader, group and timezone models; each mapper builds one
' new model and never returns Nothing.
Imports Paxton.Net2.OemClientLibrary
Imports Ralvaria.Models
Imports Ralvaria.Utilities.modGeneral

Partial Public Class PaxtonDataManager
    Inherits DataManagerBase.cBaseDataManager

    ' The user's one access level is kept in external_data: UpdateGroupsUsers reads it back as the level to look up.
    Private Function MapUser(iUser As Integer, uv As IUserView) As BaseData
        ' Both external_id and employee_no carry the Paxton user key, the same pair MapPicture
        ' sets, so a user's picture matches its user.
        Return New UserData With {.external_id = iUser, .employee_no = iUser, .external_data = uv.AccessLevelId, .first_name = uv.FirstName,
            .mi = uv.MiddleName, .last_name = uv.Surname, .telephone = uv.Telephone, .active = uv.Active,
            .start_date = uv.ActivationDate, .end_date = uv.ExpiryDate}
    End Function
    ''' <summary>
    ''' CStr throws on a null id column, while null names fall back to "".
    ''' </summary>
    Private Function MapZone(dr As DataRow) As BaseData
        Return New ZoneData With {.external_id = CStr(dr("AreaID")), .name = NullToString(dr("AreaName"), "")}
    End Function
    Private Function MapReader(dr As DataRow) As BaseData
        Return New ReaderData With {.external_id = CStr(dr("PeripheralID")), .name = NullToString(dr("PeripheralName"), ""), .serial_number = NullToString(dr("SerialNumber"), "")}
    End Function
    Private Function MapGroup(dr As DataRow) As BaseData
        Return New GroupData With {.external_id = CStr(dr("AccessLevelID")), .name = NullToString(dr("AccessLevelName"), "")}
    End Function
    ''' <summary>
    ''' The Paxton timezone id becomes external_id, which UpdateTimeZones later uses to attach
    ''' intervals to their local timezone.
    ''' </summary>
    Private Function MapTimeZone(iTimezone As Integer, sName As String) As BaseData
        Return New TimezoneData With {.external_id = iTimezone, .name = sName}
    End Function
End Class
