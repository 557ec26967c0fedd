Imports Ralvaria.Models

Partial Public Class BoschSyncClass

#Region " Event Declarations "

    'Event raised when data has been removed.
    Public Event RaiseUsersRemovedEvent As RaiseUsersRemovedEventEventHandler
    Private Sub RaiseUsersRemoved(lBaseData As List(Of BaseData))
        ' RaiseEvent does nothing when no handler is attached, so callers need not check for
        ' subscribers before calling these helpers.
        RaiseEvent RaiseUsersRemovedEvent(lBaseData)
    End Sub

    'Event raised when data has been updated.
    Public Event RaiseBadgesUpdatedEvent As RaiseBadgesUpdatedEventEventHandler
    Private Sub RaiseBadgesUpdated(lBaseData As List(Of BaseData))
        ' Handlers run synchronously on the caller's thread, in the order they were attached. An
        ' exception from one handler propagates back to the caller, and the remaining handlers are
        ' skipped.
        RaiseEvent RaiseBadgesUpdatedEvent(lBaseData)
    End Sub

    'Event raised when data has been removed.
    Public Event RaiseBadgesRemovedEvent As RaiseBadgesRemovedEventEventHandler
    Private Sub RaiseBadgesRemoved(lBaseData As List(Of BaseData))
        ' Every handler receives the same list instance. If a handler adds or removes items, later
        ' handlers and the caller see the change.
        RaiseEvent RaiseBadgesRemovedEvent(lBaseData)
    End Sub

    'Event raised when data has been updated.
    Public Event RaiseGroupsUpdatedEvent As RaiseGroupsUpdatedEventEventHandler
    Private Sub RaiseGroupsUpdated(lBaseData As List(Of BaseData))
        ' Each event has its own delegate type, so a handler attached to one kind of update is
        ' never called for another kind.
        RaiseEvent RaiseGroupsUpdatedEvent(lBaseData)
    End Sub

    'Event raised when data has been removed.
    Public Event RaiseGroupsRemovedEvent As RaiseGroupsRemovedEventEventHandler
    Private Sub RaiseGroupsRemoved(lBaseData As List(Of BaseData))
        RaiseEvent RaiseGroupsRemovedEvent(lBaseData)
    End Sub

    'Event raised when data has been updated.
    Public Event RaiseGroupsUsersUpdatedEvent As RaiseGroupsUsersUpdatedEventEventHandler
    Private Sub RaiseGroupsUsersUpdated(lBaseData As List(Of BaseData))
        RaiseEvent RaiseGroupsUsersUpdatedEvent(lBaseData)
    End Sub

    'Event raised when data has been removed.
    Public Event RaiseGroupsUsersRemovedEvent As RaiseGroupsUsersRemovedEventEventHandler
    Private Sub RaiseGroupsUsersRemoved(lBaseData As List(Of BaseData))
        RaiseEvent RaiseGroupsUsersRemovedEvent(lBaseData)
    End Sub

    'Event raised when data has been updated.
    Public Event RaiseGroupsReadersUpdatedEvent As RaiseGroupsReadersUpdatedEventEventHandler
    Private Sub RaiseGroupsReadersUpdated(lBaseData As List(Of BaseData))
        RaiseEvent RaiseGroupsReadersUpdatedEvent(lBaseData)
    End Sub

    'Event raised when data has been removed.
    Public Event RaiseGroupsReadersRemovedEvent As RaiseGroupsReadersRemovedEventEventHandler
    Private Sub RaiseGroupsReadersRemoved(lBaseData As List(Of BaseData))
        RaiseEvent RaiseGroupsReadersRemovedEvent(lBaseData)
    End Sub

    'Event raised when data has been updated.
    Public Event RaiseTimezonesUpdatedEvent As RaiseTimezonesUpdatedEventEventHandler
    Private Sub RaiseTimezonesUpdated(lBaseData As List(Of BaseData))
        RaiseEvent RaiseTimezonesUpdatedEvent(lBaseData)
    End Sub

    'Event raised when data has been removed.
    Public Event RaiseTimezonesRemovedEvent As RaiseTimezonesRemovedEventEventHandler
    Private Sub RaiseTimezonesRemoved(lBaseData As List(Of BaseData))
        RaiseEvent RaiseTimezonesRemovedEvent(lBaseData)
    End Sub

    'Event raised when data has been updated.
    Public Event RaiseTimezoneIntervalsUpdatedEvent As RaiseTimezoneIntervalsUpdatedEventEventHandler
    Private Sub RaiseTimezoneIntervalsUpdated(lBaseData As List(Of BaseData))
        RaiseEvent RaiseTimezoneIntervalsUpdatedEvent(lBaseData)
    End Sub

    'Event raised when data has been removed.
    Public Event RaiseTimezoneIntervalsRemovedEvent As RaiseTimezoneIntervalsRemovedEventEventHandler
    Private Sub RaiseTimezoneIntervalsRemoved(lBaseData As List(Of BaseData))
        RaiseEvent RaiseTimezoneIntervalsRemovedEvent(lBaseData)
    End Sub

    'Event raised when data has been removed.
    Public Event RaiseHolidaysRemovedEvent As RaiseHolidaysRemovedEventEventHandler
    ''' <summary>
    ''' A Nothing list is passed on to handlers unchanged, since no check is made here. An empty
    ''' list still raises the event.
    ''' </summary>
    Private Sub RaiseHolidaysRemoved(lBaseData As List(Of BaseData))
        RaiseEvent RaiseHolidaysRemovedEvent(lBaseData)
    End Sub

    'Event raised when data has been updated.
    Public Event RaiseHolidaysUpdatedEvent As RaiseHolidaysUpdatedEventEventHandler
    Private Sub RaiseHolidaysUpdated(lBaseData As List(Of BaseData))
        RaiseEvent RaiseHolidaysUpdatedEvent(lBaseData)
    End Sub

#End Region

End Class
