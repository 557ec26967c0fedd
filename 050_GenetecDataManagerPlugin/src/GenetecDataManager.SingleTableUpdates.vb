' Refreshes one named list from the Genetec SDK. Most lists are sent to UpdateGenericTableAsync
' with an entity type, a table name, one mapping delegate and a pair of updated/removed raise
' callbacks. The two timezone lists go through one combined timezone update instead.
Option Strict Off

Imports DataManagerBase
Imports Ralvaria.Utilities
Imports Ralvaria.Models
Imports RestSharp
Imports Genetec.Sdk
Imports Genetec.Sdk.Entities
Imports Genetec.Sdk.Entities.Alarms
Imports Genetec.Sdk.Queries
Imports Genetec.Sdk.Administration


Partial Public Class GenetecDataManager
    Inherits cBaseDataManager


#Region "Single Table Updates"

    ''' <summary>
    ''' Each case fills exactly one of the seven mapping slots, and which slot is used depends on
    ''' the list. bPartial is not read in this method.
    ''' </summary>
    Private Async Function UpdateSingleTableAsync(listName As modDataManagerEnums.LISTS, bPartial As Boolean) As Task(Of Boolean)

        ' Starts True, so the guarded call in whichever case matches always runs.
        Dim bSuccessful As Boolean = True
        ' Holds the unsupported-list message. It is never returned, so a caller only sees False.
        Dim strError As String = ""

        Select Case listName
            Case modDataManagerEnums.LISTS.BADGES
                If bSuccessful Then bSuccessful = Await UpdateGenericTableAsync(CType(9, EntityType), "badges", Nothing, AddressOf GenetecMapBadge, Nothing, Nothing, Nothing, Nothing, Nothing, AddressOf RaiseBadgesUpdated, AddressOf RaiseBadgesRemoved)
            Case modDataManagerEnums.LISTS.GROUPS
                If bSuccessful Then bSuccessful = Await UpdateGenericTableAsync(CType(2, EntityType), "groups", AddressOf GenetecMapGroup, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, AddressOf RaiseGroupsUpdated, AddressOf RaiseGroupsRemoved)
            Case modDataManagerEnums.LISTS.USERS
                If bSuccessful Then bSuccessful = Await UpdateGenericTableAsync(CType(7, EntityType), "users", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, AddressOf RaiseUsersUpdated, AddressOf RaiseUsersRemoved)
            Case modDataManagerEnums.LISTS.DOORS
                If bSuccessful Then bSuccessful = Await UpdateGenericTableAsync(CType(11, EntityType), "doors", Nothing, Nothing, AddressOf GenetecMapDoor, Nothing, Nothing, Nothing, Nothing, AddressOf RaiseDoorsUpdated, AddressOf RaiseDoorsRemoved)
            Case modDataManagerEnums.LISTS.READERS
                If bSuccessful Then bSuccessful = Await UpdateGenericTableAsync(CType(1, EntityType), "readers", AddressOf GenetecMapReader, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, AddressOf RaiseReadersUpdated, AddressOf RaiseReadersRemoved)
            Case modDataManagerEnums.LISTS.ZONES
                If bSuccessful Then bSuccessful = Await UpdateGenericTableAsync(CType(5, EntityType), "zones", AddressOf GenetecMapZone, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, AddressOf RaiseZonesUpdated, AddressOf RaiseZonesRemoved)
            Case modDataManagerEnums.LISTS.GROUPS_READERS
                ' Uses the same entity type as GROUPS but passes its mapper in a different slot
                ' under a different table name. This turns the same group entities into link rows.
                If bSuccessful Then bSuccessful = Await UpdateGenericTableAsync(CType(2, EntityType), "groups_readers", Nothing, Nothing, Nothing, Nothing, AddressOf GenetecMapGroupReader, Nothing, Nothing, AddressOf RaiseGroupsReadersUpdated, AddressOf RaiseGroupsReadersRemoved)
            Case modDataManagerEnums.LISTS.GROUPS_USERS
                If bSuccessful Then bSuccessful = Await UpdateGenericTableAsync(CType(2, EntityType), "groups_users", Nothing, Nothing, Nothing, Nothing, AddressOf GenetecMapGroupUser, Nothing, Nothing, AddressOf RaiseGroupsUsersUpdated, AddressOf RaiseGroupsUsersRemoved)
            ' Both timezone lists take the same path. Its outcome never changes bSuccessful, so
            ' these cases return True.
            Case modDataManagerEnums.LISTS.TIMEZONES, modDataManagerEnums.LISTS.TIMEZONE_INTERVALS
                UpdateTimezonesAndTimezoneIntervals(strError)
            ' An unsupported list, for example one not handled above, returns False without
            ' touching any table.
            Case Else
                bSuccessful = False
                strError = "Single Table Update not supported for " & listName.ToString
        End Select

        ' Returns the result of the one generic update that ran, or True for the timezone lists.
        Return bSuccessful
    End Function

#End Region

End Class
