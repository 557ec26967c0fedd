' Exposes this data manager's change notifications as events and gives public methods that raise
' them, so code outside the declaring class can announce additions, updates and removals. Each
' Raise method forwards its list unchanged to one event, with this instance as sender. The one
' exception is the log method, which passes the manager's identifier instead. VB runs handlers in
' order on the caller's thread, so a Raise call returns only after every subscriber has finished.
' An exception thrown by a handler propagates back to whoever called the Raise method.
Imports Ralvaria.Models
Imports Ralvaria.Utilities.Logging

Partial Public MustInherit Class cBaseDataManager
    Implements IDataManager

#Region " Events "
    ''' <summary>
    ''' These events satisfy IDataManager, so subscribers holding only the interface can attach to
    ''' them. Raising an event with no handlers attached does nothing.
    ''' </summary>
    Public Event ZonesRemoved As IDataManager.ZonesRemovedEventHandler Implements IDataManager.ZonesRemoved

    Public Event ZonesUpdated As IDataManager.ZonesUpdatedEventHandler Implements IDataManager.ZonesUpdated

    Public Event UDFsRemoved As IDataManager.UDFsRemovedEventHandler Implements IDataManager.UDFsRemoved

    Public Event UDFsUpdated As IDataManager.UDFsUpdatedEventHandler Implements IDataManager.UDFsUpdated

    Public Event UsersLastZoneUpdated As IDataManager.UsersLastZoneUpdatedEventHandler Implements IDataManager.UsersLastZoneUpdated

    Public Event TimezonesRemoved As IDataManager.TimezonesRemovedEventHandler Implements IDataManager.TimezonesRemoved

    Public Event TimezonesUpdated As IDataManager.TimezonesUpdatedEventHandler Implements IDataManager.TimezonesUpdated

    Public Event HolidaysRemoved As IDataManager.HolidaysRemovedEventHandler Implements IDataManager.HolidaysRemoved

    Public Event HolidaysUpdated As IDataManager.HolidaysUpdatedEventHandler Implements IDataManager.HolidaysUpdated

    Public Event UsersZonesRemoved As IDataManager.UsersZonesRemovedEventHandler Implements IDataManager.UsersZonesRemoved

    Public Event UsersZonesUpdated As IDataManager.UsersZonesUpdatedEventHandler Implements IDataManager.UsersZonesUpdated

    Public Event TimezoneIntervalsRemoved As IDataManager.TimezoneIntervalsRemovedEventHandler Implements IDataManager.TimezoneIntervalsRemoved

    Public Event TimezoneIntervalsUpdated As IDataManager.TimezoneIntervalsUpdatedEventHandler Implements IDataManager.TimezoneIntervalsUpdated

    Public Event FingerprintsRemoved As IDataManager.FingerprintsRemovedEventHandler Implements IDataManager.FingerprintsRemoved

    Public Event FingerprintsUpdated As IDataManager.FingerprintsUpdatedEventHandler Implements IDataManager.FingerprintsUpdated

    Public Event WatchListsRemoved As IDataManager.WatchListsRemovedEventHandler Implements IDataManager.WatchListsRemoved

    Public Event WatchListsUpdated As IDataManager.WatchListsUpdatedEventHandler Implements IDataManager.WatchListsUpdated

    ''' <summary>
    ''' Sends m_DMGuid rather than Me, so log listeners tell managers apart by identifier, not by
    ''' object reference.
    ''' </summary>
    Public Sub RaiseLoggedEvent(ByVal sVal As String, ByVal lvl As LOG_TYPE)
        RaiseEvent LoggedEvent(m_DMGuid, sVal, lvl)
    End Sub
    ''' <summary>
    ''' VB allows RaiseEvent only inside the declaring class, so derived managers call public
    ''' wrappers like this one to fire events. The handler gets the same list object as the caller,
    ''' so a change made in a handler is visible to the caller afterwards.
    ''' </summary>
    Public Sub RaiseRecordsAddedOrUpdated(ByVal lst As List(Of BaseData))
        RaiseEvent RecordsAddedOrUpdated(Me, lst)
    End Sub

    Public Sub RaiseXPEActivitiesSent(ByVal lst As List(Of BaseData))
        RaiseEvent XPEActivitiesSent(Me, lst)
    End Sub

    ''' <summary>
    ''' Only additions are reported for activities here; no matching update or removal wrapper
    ''' exists in this group.
    ''' </summary>
    Public Sub RaiseActivitiesAdded(lsAdded As List(Of BaseData))
        RaiseEvent ActivitiesAdded(Me, lsAdded)
    End Sub
    Public Sub RaiseBadgeTypesUpdated(lsUpdated As List(Of BaseData))
        RaiseEvent BadgeTypesUpdated(Me, lsUpdated)
    End Sub
    Public Sub RaiseBadgeTypesRemoved(lsRemoved As List(Of BaseData))
        RaiseEvent BadgeTypesRemoved(Me, lsRemoved)
    End Sub
    Public Sub RaiseBadgesUpdated(lsUpdated As List(Of BaseData))
        RaiseEvent BadgesUpdated(Me, lsUpdated)
    End Sub
    Public Sub RaiseBadgesRemoved(lsRemoved As List(Of BaseData))
        RaiseEvent BadgesRemoved(Me, lsRemoved)
    End Sub
    Public Sub RaiseCompaniesUpdated(lsUpdated As List(Of BaseData))
        RaiseEvent CompaniesUpdated(Me, lsUpdated)
    End Sub
    Public Sub RaiseCompaniesRemoved(lsRemoved As List(Of BaseData))
        RaiseEvent CompaniesRemoved(Me, lsRemoved)
    End Sub
    ''' <summary>
    ''' WatchListsUpdated and WatchListsRemoved are declared in this file, and these two wrappers
    ''' are the way to raise them.
    ''' </summary>
    Public Sub RaiseWatchListsUpdated(lsUpdated As List(Of BaseData))
        RaiseEvent WatchListsUpdated(Me, lsUpdated)
    End Sub
    Public Sub RaiseWatchListsRemoved(lsRemoved As List(Of BaseData))
        RaiseEvent WatchListsRemoved(Me, lsRemoved)
    End Sub
    ''' <summary>
    ''' lstIgnoreFields goes to handlers next to the updated doors, so a handler can receive a list
    ''' of field names beside the records.
    ''' </summary>
    Public Sub RaiseDoorsUpdated(lsUpdated As List(Of BaseData), lstIgnoreFields As List(Of String))
        RaiseEvent DoorsUpdated(Me, lsUpdated, lstIgnoreFields)
    End Sub
    ''' <summary>
    ''' Passes Nothing as the ignore list, so DoorsUpdated handlers must accept a null third
    ''' argument as well as a populated list.
    ''' </summary>
    Public Sub RaiseDoorsUpdated(lsUpdated As List(Of BaseData))
        RaiseEvent DoorsUpdated(Me, lsUpdated, Nothing)
    End Sub
    Public Sub RaiseDoorsRemoved(ByVal lsRemoved As List(Of BaseData))
        RaiseEvent DoorsRemoved(Me, lsRemoved)
    End Sub
    ''' <summary>
    ''' Forwards to the FingerprintsUpdated event; the method name's capitalisation differs from the
    ''' event name, which matters only when searching by exact text.
    ''' </summary>
    Public Sub RaiseFingerPrintsUpdated(lsUpdated As List(Of BaseData))
        RaiseEvent FingerprintsUpdated(Me, lsUpdated)
    End Sub
    Public Sub RaiseFingerPrintsRemoved(lsRemoved As List(Of BaseData))
        RaiseEvent FingerprintsRemoved(Me, lsRemoved)
    End Sub
    ''' <summary>
    ''' Group link records (readers, holidays, users) each have their own updated and removed
    ''' events, so a subscriber can attach to one link type alone.
    ''' </summary>
    Public Sub RaiseGroupsReadersUpdated(lsUpdated As List(Of BaseData))
        RaiseEvent GroupsReadersUpdated(Me, lsUpdated)
    End Sub
    Public Sub RaiseGroupsReadersRemoved(lsRemoved As List(Of BaseData))
        RaiseEvent GroupsReadersRemoved(Me, lsRemoved)
    End Sub
    Public Sub RaiseGroupsHolidaysUpdated(lsUpdated As List(Of BaseData))
        RaiseEvent GroupsHolidaysUpdated(Me, lsUpdated)
    End Sub
    Public Sub RaiseGroupsHolidaysRemoved(lsRemoved As List(Of BaseData))
        RaiseEvent GroupsHolidaysRemoved(Me, lsRemoved)
    End Sub
    Public Sub RaiseGroupsUpdated(lsUpdated As List(Of BaseData))
        RaiseEvent GroupsUpdated(Me, lsUpdated)
    End Sub
    Public Sub RaiseGroupsRemoved(lsRemoved As List(Of BaseData))
        RaiseEvent GroupsRemoved(Me, lsRemoved)
    End Sub
    ''' <summary>
    ''' Like every wrapper here, this does no filtering; an empty or Nothing list is passed to
    ''' handlers as given.
    ''' </summary>
    Public Sub RaiseGroupsUsersUpdated(lsUpdated As List(Of BaseData))
        RaiseEvent GroupsUsersUpdated(Me, lsUpdated)
    End Sub
    Public Sub RaiseGroupsUsersRemoved(lsRemoved As List(Of BaseData))
        RaiseEvent GroupsUsersRemoved(Me, lsRemoved)
    End Sub
#End Region

End Class
