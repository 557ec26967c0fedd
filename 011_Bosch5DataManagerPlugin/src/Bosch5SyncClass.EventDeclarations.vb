' Publishes the class's sync changes as public events, with updated and removed events for each
' kind of record, and each event is raised by a private helper that passes the list of base-data
' records on unchanged. The rest of the class calls these helpers rather than RaiseEvent, so
' subscribers get each batch synchronously on the calling thread. An exception thrown by a handler
' goes back to that caller and stops the handlers after it.
Imports System.Data.SqlClient
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports W32_ACEInterface
Imports Ralvaria.Utilities

Partial Public Class Bosch5SyncClass

#Region "Class Events"

    ''' <summary>
    ''' Subscribers attach with AddHandler or WithEvents, and when none is attached RaiseEvent does
    ''' nothing, so the helpers need no Nothing check on the event.
    ''' </summary>
    Public Event RaiseUsersUpdatedEvent As RaiseUsersUpdatedEventEventHandler
    ''' <summary>
    ''' Every handler receives the same list object in subscription order, so a handler that changes
    ''' the list changes what later handlers see.
    ''' </summary>
    Private Sub RaiseUsersUpdated(ByVal lBaseData As List(Of Ralvaria.Models.BaseData))
        RaiseEvent RaiseUsersUpdatedEvent(lBaseData)
    End Sub

    Public Event RaiseUsersRemovedEvent As RaiseUsersRemovedEventEventHandler
    ''' <summary>
    ''' The helper does not check an empty or Nothing list and passes it on as it is, so handlers
    ''' must cope with both.
    ''' </summary>
    Private Sub RaiseUsersRemoved(ByVal lBaseData As List(Of Ralvaria.Models.BaseData))
        RaiseEvent RaiseUsersRemovedEvent(lBaseData)
    End Sub

    Public Event RaiseBadgesUpdatedEvent As RaiseBadgesUpdatedEventEventHandler
    Private Sub RaiseBadgesUpdated(ByVal lBaseData As List(Of Ralvaria.Models.BaseData))
        RaiseEvent RaiseBadgesUpdatedEvent(lBaseData)
    End Sub

    Public Event RaiseBadgesRemovedEvent As RaiseBadgesRemovedEventEventHandler
    Private Sub RaiseBadgesRemoved(ByVal lBaseData As List(Of Ralvaria.Models.BaseData))
        RaiseEvent RaiseBadgesRemovedEvent(lBaseData)
    End Sub

    Public Event RaiseGroupsUpdatedEvent As RaiseGroupsUpdatedEventEventHandler
    Private Sub RaiseGroupsUpdated(ByVal lBaseData As List(Of Ralvaria.Models.BaseData))
        RaiseEvent RaiseGroupsUpdatedEvent(lBaseData)
    End Sub

    Public Event RaiseGroupsRemovedEvent As RaiseGroupsRemovedEventEventHandler
    Private Sub RaiseGroupsRemoved(ByVal lBaseData As List(Of Ralvaria.Models.BaseData))
        RaiseEvent RaiseGroupsRemovedEvent(lBaseData)
    End Sub

    ''' <summary>
    ''' Group membership has its own pair of events, so a handler that only watches the group events
    ''' is not told about membership changes.
    ''' </summary>
    Public Event RaiseGroupsUsersUpdatedEvent As RaiseGroupsUsersUpdatedEventEventHandler
    Private Sub RaiseGroupsUsersUpdated(ByVal lBaseData As List(Of Ralvaria.Models.BaseData))
        RaiseEvent RaiseGroupsUsersUpdatedEvent(lBaseData)
    End Sub

    Public Event RaiseGroupsUsersRemovedEvent As RaiseGroupsUsersRemovedEventEventHandler
    Private Sub RaiseGroupsUsersRemoved(ByVal lBaseData As List(Of Ralvaria.Models.BaseData))
        RaiseEvent RaiseGroupsUsersRemovedEvent(lBaseData)
    End Sub

    ''' <summary>
    ''' Reader assignments to groups are likewise raised only through these two events.
    ''' </summary>
    Public Event RaiseGroupsReadersUpdatedEvent As RaiseGroupsReadersUpdatedEventEventHandler
    Private Sub RaiseGroupsReadersUpdated(ByVal lBaseData As List(Of Ralvaria.Models.BaseData))
        RaiseEvent RaiseGroupsReadersUpdatedEvent(lBaseData)
    End Sub

    Public Event RaiseGroupsReadersRemovedEvent As RaiseGroupsReadersRemovedEventEventHandler
    Private Sub RaiseGroupsReadersRemoved(ByVal lBaseData As List(Of Ralvaria.Models.BaseData))
        RaiseEvent RaiseGroupsReadersRemovedEvent(lBaseData)
    End Sub

    Public Event RaiseTimezonesUpdatedEvent As RaiseTimezonesUpdatedEventEventHandler
    Private Sub RaiseTimezonesUpdated(ByVal lBaseData As List(Of Ralvaria.Models.BaseData))
        RaiseEvent RaiseTimezonesUpdatedEvent(lBaseData)
    End Sub

    Public Event RaiseTimezonesRemovedEvent As RaiseTimezonesRemovedEventEventHandler
    Private Sub RaiseTimezonesRemoved(ByVal lBaseData As List(Of Ralvaria.Models.BaseData))
        RaiseEvent RaiseTimezonesRemovedEvent(lBaseData)
    End Sub

    ''' <summary>
    ''' Interval changes raise only these events and not the timezone events above.
    ''' </summary>
    Public Event RaiseTimezoneIntervalsUpdatedEvent As RaiseTimezoneIntervalsUpdatedEventEventHandler
    Private Sub RaiseTimezoneIntervalsUpdated(ByVal lBaseData As List(Of Ralvaria.Models.BaseData))
        RaiseEvent RaiseTimezoneIntervalsUpdatedEvent(lBaseData)
    End Sub

    Public Event RaiseTimezoneIntervalsRemovedEvent As RaiseTimezoneIntervalsRemovedEventEventHandler
    Private Sub RaiseTimezoneIntervalsRemoved(ByVal lBaseData As List(Of Ralvaria.Models.BaseData))
        RaiseEvent RaiseTimezoneIntervalsRemovedEvent(lBaseData)
    End Sub

    Public Event RaiseHolidaysRemovedEvent As RaiseHolidaysRemovedEventEventHandler
    Private Sub RaiseHolidaysRemoved(ByVal lBaseData As List(Of Ralvaria.Models.BaseData))
        RaiseEvent RaiseHolidaysRemovedEvent(lBaseData)
    End Sub

#End Region

End Class
