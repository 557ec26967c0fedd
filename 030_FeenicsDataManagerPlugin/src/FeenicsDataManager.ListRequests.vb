' Fetches lists of access-control records from a Feenics client and gathers local areas across all
' controllers. GetFeenicsDataAsync is a single dispatcher that maps a LISTS value to one client
' call. It returns Nothing unless m_folderInfo has been set. GetAllLocalAreas first gets the
' controllers, then calls the dispatcher with ZONES once per controller and merges the results
' into one list.
Imports DataManagerBase.modDataManagerEnums
Imports Feenics.Keep.WebApi.Model
Imports Feenics.Keep.WebApi.Wrapper
Imports MongoDB.Bson
Imports Ralvaria.Utilities.Logging

Partial Public Class FeenicsDataManager
    Inherits DataManagerBase.cBaseDataManager

    ''' <summary>
    ''' Each optional argument is used only by its own list: page and pageSize for USERS,
    ''' accessLevelInfo for GROUPS_USERS, controller for ZONES, localArea for OCCUPANCY and
    ''' personInfo for BADGE_ACCESS. All other lists ignore them.
    ''' </summary>
    Private Async Function GetFeenicsDataAsync(lists As LISTS, Optional page As Integer = 0, Optional pageSize As Integer = 0, Optional accessLevelInfo As AccessLevelInfo = Nothing, Optional controller As ControllerInfo = Nothing, Optional personInfo As PersonInfo = Nothing, Optional localArea As LocalAreaInfo = Nothing) As Task(Of IEnumerable)
        ' The folder check applies to every list, including those whose calls never use
        ' m_folderInfo.
        If m_folderInfo IsNot Nothing Then
            Dim result As IEnumerable(Of Object) = Nothing
            ' A LISTS value with no case here leaves result as Nothing. That Nothing is returned,
            ' and in verbose mode it is logged as No Result.
            Select Case lists
                Case LISTS.GROUPS
                    result = Await m_client.GetAccessLevelsAsync(m_folderInfo)
                Case LISTS.BADGE_TYPES
                    result = Await m_client.GetBadgeTypesAsync(m_folderInfo)
                Case LISTS.READERS
                    result = Await m_client.GetMercuryReadersAsync(m_folderInfo)
                Case LISTS.USERS
                    result = Await m_client.GetPeopleAsync(m_folderInfo, page, pageSize)
                Case LISTS.TIMEZONES
                    result = Await m_client.GetSchedulesAsync(m_folderInfo)
                Case LISTS.GROUPS_USERS
                    result = Await m_client.GetPeopleForAccessLevelAsync(accessLevelInfo)
                Case LISTS.ZONES
                    result = Await m_client.GetLocalAreasForControllerAsync(controller)
                Case LISTS.OCCUPANCY
                    result = Await m_client.GetPeopleInLocalAreaAsync(localArea)
                Case LISTS.HOLIDAYS
                    result = Await m_client.GetHolidayDaysAsync(m_folderInfo)
                Case LISTS.BADGE_ACCESS
                    result = Await m_client.GetAccessLevelsForPersonAsync(personInfo)
            End Select
            ' Verbose mode writes one log entry per returned item before the result goes back to
            ' the caller.
            If m_bOverlyVerboseAPIData Then
                If result IsNot Nothing Then
                    For Each obj In result
                        RaiseLoggedEvent("Feenics API Resutlt for " & lists.ToString() & " - " & obj.ToString(), LOG_TYPE.VERBOSE)
                    Next
                Else
                    RaiseLoggedEvent("Feenics API Resutlt for " & lists.ToString() & " - No Result", LOG_TYPE.VERBOSE)
                End If
            End If
            Return result
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Loops over all controllers and gets all of their local areas
    ''' </summary>
    Private Async Function GetAllLocalAreas() As Task(Of List(Of LocalAreaInfo))
        'Lets first get all controllers
        Dim lstLocapAreas As New List(Of LocalAreaInfo)
        Dim lstControllerResult As IEnumerable(Of ControllerInfo) = Await GetAllControllers()
        If lstControllerResult IsNot Nothing Then
            Dim lstControllers As List(Of ControllerInfo) = lstControllerResult.ToList
            If lstControllers IsNot Nothing AndAlso lstControllers.Count > 0 Then
                For Each controller In lstControllers
                    ' The empty positional slots skip page, pageSize and accessLevelInfo, so the
                    ' controller lands in the controller parameter.
                    Dim lstLocalAreas As IEnumerable(Of LocalAreaInfo) = Await GetFeenicsDataAsync(LISTS.ZONES, , , , controller)
                    If lstLocalAreas IsNot Nothing Then
                        Dim lstTemp As List(Of LocalAreaInfo) = lstLocalAreas.ToList
                        If lstTemp IsNot Nothing AndAlso lstTemp.Count > 0 Then
                            For Each area In lstTemp
                                lstLocapAreas.Add(area)
                            Next
                        Else
                            ' An empty area list for one controller logs a warning, and the loop
                            ' moves on to the next controller. A Nothing result is skipped without
                            ' any warning.
                            RaiseLoggedEvent("Failed to get Local Areas : ", LOG_TYPE.WARNING)
                        End If
                    End If
                Next
            Else
                ' When GetAllControllers returns Nothing, no warning is logged and an empty list
                ' is returned.
                RaiseLoggedEvent("Failed to get Local Areas - No controllers found", LOG_TYPE.WARNING)
            End If
        End If
        ' The result is never Nothing. It is empty when no areas were found.
        Return lstLocapAreas
    End Function

End Class
