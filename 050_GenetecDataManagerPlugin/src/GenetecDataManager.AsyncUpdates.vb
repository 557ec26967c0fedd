' Loads every configured entity into the SDK cache page by page and runs the ordered table
' synchronizations. The cache load detaches the EntitiesAdded handler and sets m_bLoadingEntities
' while paging, then restores both. RunPartialUpdateAsync syncs groups, readers, zones, doors,
' timezones and group-reader links in a fixed order. UpdateTablesAsync runs that partial sync
' first and adds users and badges only if it succeeds.
Imports System.Threading
Imports DataManagerBase
Imports Genetec.Sdk
Imports Genetec.Sdk.Entities
Imports Genetec.Sdk.Enums
Imports Genetec.Sdk.Queries
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

Partial Public Class GenetecDataManager
    Inherits cBaseDataManager

    ''' <summary>
    ''' As an Async Sub, callers cannot await it or see its outcome, so exceptions are caught here
    ''' and the result is only reported through the log.
    ''' </summary>
    Private Async Sub LoadEntitiesIntoCacheAsync(query As EntityConfigurationQuery)
        Dim bDone As Boolean = False
        Dim bSuccess As Boolean = False
        Dim sError As String = "Failed to pull all entities into cache for events"
        RaiseLoggedEvent("Caching entity GUIDs for software events", LOG_TYPE.INFORMATION)

        Try
            query.Page = 1
            query.PageSize = m_iPageSize
            m_bLoadingEntities = True
            ' Detaching the handler keeps EntitiesAddedEventHandler from running for entities that
            ' arrive while the query pages through the cache.
            RemoveHandler _sdk.EntitiesAdded, AddressOf EntitiesAddedEventHandler
            Do Until bDone
                Dim qca As QueryCompletedEventArgs = Await Task.Factory.FromAsync(Of QueryCompletedEventArgs)(query.BeginQuery(Nothing, Nothing), AddressOf query.EndQuery, TaskCreationOptions.None)

                If qca.Success Then
                    ' A full page means more rows may follow. With a page size of 500, a page of
                    ' 500 rows moves to page 2, while 499 rows ends the loop. An exact multiple
                    ' costs one extra query that returns 0 rows.
                    If qca.Data.Rows.Count >= m_iPageSize Then
                        query.Page += 1
                    Else
                        bDone = True
                        bSuccess = True
                    End If
                Else
                    ' A failed query ends paging with bSuccess still False, so the default sError
                    ' is logged.
                    bDone = True
                End If

            Loop
            m_bLoadingEntities = False
            Await Task.Delay(2500) 'wait a bit to make sure we process any pending entitiesadded events
            AddHandler _sdk.EntitiesAdded, AddressOf EntitiesAddedEventHandler
        Catch ex As Exception
            bSuccess = False
            m_bLoadingEntities = False
            sError = "Exception in caching entities: " & GetExceptionText(ex, 25)
            ' The handler is reattached on the exception path as well, so event handling resumes
            ' whatever happens.
            AddHandler _sdk.EntitiesAdded, AddressOf EntitiesAddedEventHandler
        End Try

        If bSuccess Then
            RaiseLoggedEvent("Finished caching entities for software events", LOG_TYPE.INFORMATION)
        Else
            RaiseLoggedEvent(sError, LOG_TYPE.CRITICAL)
        End If
    End Sub

    Private Async Function RunPartialUpdateAsync(bFromFullUpdate As Boolean) As Threading.Tasks.Task(Of Boolean)
        Dim bSuccess As Boolean = True
        Dim sError As String = ""

        ' Each step runs only if every earlier step succeeded, so the first failure skips the
        ' rest.
        If bSuccess Then bSuccess = Await UpdateGenericTableAsync(EntityType.AccessRule, "groups", AddressOf GenetecMapGroup,,,,,,, AddressOf RaiseGroupsUpdated, AddressOf RaiseGroupsRemoved)
        If bSuccess Then bSuccess = Await UpdateGenericTableAsync(EntityType.AccessPoint, "readers", AddressOf GenetecMapReader,,,,,,, AddressOf RaiseReadersUpdated, AddressOf RaiseReadersRemoved)
        If bSuccess Then bSuccess = Await UpdateGenericTableAsync(EntityType.Area, "zones", AddressOf GenetecMapZone,,,,,,, AddressOf RaiseZonesUpdated, AddressOf RaiseZonesRemoved)
        If bSuccess Then bSuccess = Await UpdateGenericTableAsync(EntityType.Door, "doors",,, AddressOf GenetecMapDoor,,,,, AddressOf RaiseDoorsUpdated, AddressOf RaiseDoorsRemoved)
        ' This runs even after a failure, and its outcome never changes bSuccess. sError is passed
        ' here, and it is the only text appended to the failure log.
        UpdateTimezonesAndTimezoneIntervals(sError)
        If bSuccess Then bSuccess = Await UpdateGenericTableAsync(EntityType.AccessRule, "groups_readers",,,,, AddressOf GenetecMapGroupReader,,, AddressOf RaiseGroupsReadersUpdated, AddressOf RaiseGroupsReadersRemoved)
        If Not bSuccess Then RaiseLoggedEvent("Error in Partial tables Sync: " & sError, LOG_TYPE.CRITICAL)

        Return bSuccess

    End Function

    Private Async Function UpdateTablesAsync() As Threading.Tasks.Task(Of Boolean)
        'Users/Badges
        Dim bSuccess As Boolean = False
        ' Users and badges are synced only after the partial tables succeed.
        bSuccess = Await RunPartialUpdateAsync(True)
        If bSuccess Then bSuccess = Await UpdateGenericTableAsync(EntityType.Cardholder, "users",,,,,,,, AddressOf RaiseUsersUpdated, AddressOf RaiseUsersRemoved)
        If bSuccess Then bSuccess = Await UpdateGenericTableAsync(EntityType.Credential, "badges",, AddressOf GenetecMapBadge,,,,,, AddressOf RaiseBadgesUpdated, AddressOf RaiseBadgesRemoved)

        Return bSuccess
    End Function
End Class
