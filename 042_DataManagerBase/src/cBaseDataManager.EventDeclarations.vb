' Declares the public events that cBaseDataManager exposes to satisfy the event members of
' IDataManager, each typed by the matching delegate declared in that interface. Because the class
' is partial, any of its other parts can raise these events, but a class deriving from this
' MustInherit base cannot call RaiseEvent on them directly.
#Region "Imports"

Imports Ralvaria.Utilities
Imports Ralvaria.Models
Imports Ralvaria.MessageQueue

#End Region ' Imports

Partial Public MustInherit Class cBaseDataManager
    Implements IDataManager

    Public Event GroupsReadersRemoved As IDataManager.GroupsReadersRemovedEventHandler Implements IDataManager.GroupsReadersRemoved
    Public Event GroupsReadersUpdated As IDataManager.GroupsReadersUpdatedEventHandler Implements IDataManager.GroupsReadersUpdated
    Public Event GroupsHolidaysRemoved As IDataManager.GroupsHolidaysRemovedEventHandler Implements IDataManager.GroupsHolidaysRemoved
    Public Event GroupsHolidaysUpdated As IDataManager.GroupsHolidaysUpdatedEventHandler Implements IDataManager.GroupsHolidaysUpdated
    Public Event GroupsZonesRemoved As IDataManager.GroupsZonesRemovedEventHandler Implements IDataManager.GroupsZonesRemoved
    Public Event GroupsZonesUpdated As IDataManager.GroupsZonesUpdatedEventHandler Implements IDataManager.GroupsZonesUpdated
    ''' <summary>
    ''' LoggedEvent has no Removed/Updated partner.
    ''' </summary>
    Public Event LoggedEvent As IDataManager.LoggedEventEventHandler Implements IDataManager.LoggedEvent
    Public Event PicturesRemoved As IDataManager.PicturesRemovedEventHandler Implements IDataManager.PicturesRemoved
    Public Event PicturesUpdated As IDataManager.PicturesUpdatedEventHandler Implements IDataManager.PicturesUpdated
    Public Event ReadersRemoved As IDataManager.ReadersRemovedEventHandler Implements IDataManager.ReadersRemoved
    Public Event ReadersUpdated As IDataManager.ReadersUpdatedEventHandler Implements IDataManager.ReadersUpdated
    Public Event UsersRemoved As IDataManager.UsersRemovedEventHandler Implements IDataManager.UsersRemoved
    Public Event UsersUpdated As IDataManager.UsersUpdatedEventHandler Implements IDataManager.UsersUpdated
    Public Event VehiclesRemoved As IDataManager.VehiclesRemovedEventHandler Implements IDataManager.VehiclesRemoved
    Public Event VehiclesUpdated As IDataManager.VehiclesUpdatedEventHandler Implements IDataManager.VehiclesUpdated
    Public Event VehicleTypesRemoved As IDataManager.VehicleTypesRemovedEventHandler Implements IDataManager.VehicleTypesRemoved
    Public Event VehicleTypesUpdated As IDataManager.VehicleTypesUpdatedEventHandler Implements IDataManager.VehicleTypesUpdated
    Public Event UserVehicleTypesRemoved As IDataManager.UserVehicleTypesRemovedEventHandler Implements IDataManager.UserVehicleTypesRemoved
    Public Event UserVehicleTypesUpdated As IDataManager.UserVehicleTypesUpdatedEventHandler Implements IDataManager.UserVehicleTypesUpdated
    ''' <summary>
    ''' The validation-message pair follows the same pattern as the pairs above it.
    ''' </summary>
    Public Event ValidationMessagesRemoved As IDataManager.ValidationMessagesRemovedEventHandler Implements IDataManager.ValidationMessagesRemoved
    Public Event ValidationMessagesUpdated As IDataManager.ValidationMessagesUpdatedEventHandler Implements IDataManager.ValidationMessagesUpdated
    ''' <summary>
    ''' XPEActivitiesSent is the only event here named for sending rather than for removal, update
    ''' or logging.
    ''' </summary>
    Public Event XPEActivitiesSent As IDataManager.XPEActivitiesSentEventHandler Implements IDataManager.XPEActivitiesSent

#Region "Variables"



#End Region ' Variables

End Class
