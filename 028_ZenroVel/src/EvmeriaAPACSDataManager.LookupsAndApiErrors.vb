' Fetches single records from the Evmeria APACS REST API by id and turns them into BaseData items
' appended to a caller-supplied list, looking up local database ids for users, badge types and
' group memberships along the way. LookupCardData handles a card issue: it maps the badge, links
' it to a user and a badge type through local tables, maps each access level into a group-user
' record, then calls GetGroupsUsersRemovedForUser to find existing memberships the API no longer
' reports and mark them deleted. LookUpData picks an endpoint from a type name and maps an access
' level, a time zone with its intervals, or an APB area. Both lookups read only the first element
' of the response's "Records" array. The namespace at the end declares data classes for API
' payloads and error details, whose ToString prints indented JSON.
Imports System.Data.Common
Imports DataManagerBase
Imports Microsoft.AspNet.SignalR.Client
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports RestSharp
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports DayOfWeek = Ralvaria.Models.DayOfWeek

Partial Public Class EvmeriaAPACSDataManager

    Inherits DataManagerBase.cBaseDataManager

    ''' <summary>
    ''' Returns False only when the API gives Nothing; otherwise it returns bRet exactly as the
    ''' caller passed it, because the method never assigns it. Exceptions are logged and swallowed,
    ''' so items added before a failure stay in lst. Items are added in a fixed order: the badge,
    ''' then the memberships from the API, then the memberships to remove.
    ''' </summary>
    Private Function LookupCardData(ByRef lst As List(Of BaseData), cardId As String, ByRef bRet As Boolean, ByRef sErr As String, conn As DbConnection, trans As DbTransaction) As Boolean

        ' Passed to every MapGroupUsersData call for this card, so those calls share one table.
        Dim hshGroupUsers As New Hashtable()
        ' Holds the memberships built from the API response, so the later comparison can tell
        ' which database memberships are still current.
        Dim lGroupsUsersForBadgeIds As New List(Of GroupUserData)
        Dim objChildren As List(Of JToken)
        Dim sFilter As String

        Try
            sFilter = GetApiFilterData("Id", "Eq", cardId)
            Dim result As JObject = GetEvmeriaAPIData($"/cardissue?filter={sFilter}")

            If result Is Nothing Then
                Return False
            End If

            objChildren = result.Children.ToList

            ' Children of a JObject are JProperty items, so this cast holds. Only the "Records"
            ' property is acted on and any other top-level property is skipped.
            For Each lastProperty As JProperty In objChildren
                lastProperty.CreateReader()
                Select Case lastProperty.Name
                    Case "Records"
                        Dim properites As Array = lastProperty.Value.ToArray
                        If properites.Length > 0 Then
                            ' Only the first record is used, since the filter matches a single
                            ' card id.
                            Dim cardData As JObject = properites(0)

                            Dim bg As BadgeData = MapBadges(cardData, Nothing, Nothing)
                            Dim user As UserData = Nothing

                            ' The user is matched by the badge's external_data against
                            ' users.external_id. Single quotes are doubled so the value stays
                            ' inside the SQL literal. With no matching row, bg.user_id keeps
                            ' whatever MapBadges set.
                            Dim results = g_dbConn.GetDataRowsBySQL($"select * from users where external_id ='{Replace(bg.external_data, "'", "''")}' AND deleted_at IS NULL and external_id IS NOT NULL", conn, trans, sErr)
                            If results IsNot Nothing AndAlso results.Count > 0 Then
                                user = New UserData(results(0))
                                bg.user_id = user.id
                            End If

                            Dim badgeType As BadgeTypeData = Nothing

                            ' The badge type is matched by name against the badge's
                            ' external_data_2, and only rows with an external id count.
                            results = g_dbConn.GetDataRowsBySQL($"select * from badge_types where name ='{Replace(bg.external_data_2, "'", "''")}' AND deleted_at IS NULL and external_id IS NOT NULL", conn, trans, sErr)
                            If results IsNot Nothing AndAlso results.Count > 0 Then
                                badgeType = New BadgeTypeData(results(0))
                                bg.badge_type_id = badgeType.id
                            End If

                            If bg IsNot Nothing Then
                                lst.Add(bg)
                            End If

                            Dim objOwner As List(Of JToken) = cardData.Children.ToList

                            For Each lastProp As JProperty In objOwner
                                lastProp.CreateReader()

                                Select Case lastProp.Name
                                    Case "AccessLevels"
                                        Dim objAL As Array = lastProp.Value.ToArray
                                        If objAL.Length > 0 Then
                                            For Each token As JObject In lastProp.Values
                                                ' Each access level needs the card's Owner object
                                                ' with an Id. That owner Id serves as the external
                                                ' id both for the membership and for the user lookup
                                                ' below.
                                                If token IsNot Nothing AndAlso IsJsonContainsKey(cardData, "Owner") AndAlso cardData("Owner").Count > 0 Then
                                                    Dim ownerData As JObject = cardData("Owner")
                                                    If IsJsonContainsKey(ownerData, "Id") Then
                                                        Dim externalID As String = ownerData("Id")
                                                        Dim groupUserData As GroupUserData = MapGroupUsersData(token, externalID, Nothing, hshGroupUsers)
                                                        If groupUserData IsNot Nothing Then
                                                            Dim userDetails = g_dbConn.GetDataRowsBySQL($"SELECT id FROM users WHERE external_id = '{Replace(externalID, "'", "''")}' AND deleted_at IS NULL AND external_id IS NOT NULL", conn, trans, sErr)
                                                            If userDetails IsNot Nothing AndAlso userDetails.Count > 0 Then
                                                                ' A null id in the row becomes -1 through
                                                                ' NullToInteger.
                                                                groupUserData.user_id = NullToInteger(userDetails(0)("id"), -1)
                                                            End If
                                                            ' Each membership goes into lst for syncing and into
                                                            ' the local list so it is kept out of the removals.
                                                            lst.Add(groupUserData)
                                                            lGroupsUsersForBadgeIds.Add(groupUserData)
                                                        End If

                                                    End If
                                                End If

                                            Next
                                        End If
                                End Select

                            Next

                            ' Runs even when the card has no access levels. In that case every
                            ' active membership of the user that has an external id comes back as
                            ' a removal.
                            Dim lGroupsUsersRemoved = GetGroupsUsersRemovedForUser(lGroupsUsersForBadgeIds, bg.user_id, conn, trans, sErr)
                            If lGroupsUsersRemoved IsNot Nothing AndAlso lGroupsUsersRemoved.Count > 0 Then
                                For Each userGroup As GroupUserData In lGroupsUsersRemoved
                                    lst.Add(userGroup)
                                Next
                            Else
                                ' Reached both when the query failed and returned Nothing and when
                                ' it returned an empty list.
                                RaiseLoggedEvent($"Failed to get Removed Groups Users for user- {bg.user_id}. Error- {sErr}", LOG_TYPE.ERROR)
                            End If

                        End If
                End Select
            Next
        Catch ex As Exception
            RaiseLoggedEvent("Failed to Get Card Data " + ex.Message, LOG_TYPE.ERROR)
        End Try

        Return bRet
    End Function
    ''' <summary>
    ''' typeId selects the endpoint: "AccessLevel", "TimeZone", "ApbArea" or "LocalApbArea". bRet
    ''' becomes True on any non-null response and False on a null one. After an exception it keeps
    ''' the caller's value.
    ''' </summary>
    Private Function LookUpData(ByRef lst As List(Of BaseData), id As String, ByRef bRet As Boolean, ByRef sErr As String, typeId As String, conn As DbConnection, trans As DbTransaction) As Boolean
        Dim sFilter As String = ""
        Dim objChildren As List(Of JToken)

        Try
            sFilter = GetApiFilterData("Id", "Eq", id)

            Dim jsonQuery = ""

            If typeId.Equals("AccessLevel") Then
                jsonQuery = $"/accesslevel?filter={sFilter}"
            ElseIf typeId.Equals("TimeZone") Then
                jsonQuery = $"/timezone?filter={sFilter}"
            ElseIf typeId.Equals("ApbArea") Then
                'GLOBAL APB
                If m_bPullGlobalAPBZones Then
                    jsonQuery = $"/treeobject?filter={sFilter}"
                Else

                    ' With global APB pulling off, the method reports success and adds nothing to
                    ' lst.
                    Return True
                End If
            ElseIf typeId.Equals("LocalApbArea") Then
                'LOCAL APB
                jsonQuery = $"/treeobject?filter={sFilter}"
            End If

            ' Both APB types query the same treeobject endpoint. They differ only in whether the
            ' global flag gates the request.
            Dim result As JObject = GetEvmeriaAPIData(jsonQuery)

            If result IsNot Nothing Then
                bRet = True
                objChildren = result.Children.ToList

                If objChildren.Count > 0 Then
                    For Each lastProperty As JProperty In objChildren
                        lastProperty.CreateReader()
                        Select Case lastProperty.Name
                            Case "Records"
                                Dim properites As Array = lastProperty.Value.ToArray
                                If properites.Length > 0 Then
                                    Dim record As JObject = properites(0)
                                    If record IsNot Nothing Then
                                        'ROLES
                                        If typeId.Equals("AccessLevel") Then
                                            Dim roleData As GroupData = MapGroupData(record)
                                            If roleData IsNot Nothing Then
                                                lst.Add(roleData)
                                            End If
                                            'TIMEZONES
                                        ElseIf typeId.Equals("TimeZone") Then

                                            Dim timeZoneData As TimezoneData = MapTimezoneData(record)
                                            If timeZoneData IsNot Nothing Then
                                                lst.Add(timeZoneData)
                                            End If
                                            ' Intervals are mapped from the same record as their
                                            ' time zone.
                                            Dim timeZoneIntervalData = MapTimezoneIntervalData(record, Nothing)

                                            If timeZoneIntervalData IsNot Nothing Then
                                                ' bRet was set True above, so intervals are added
                                                ' whenever the mapper returns a list.
                                                If bRet Then
                                                    For Each interval As TimezoneIntervalData In timeZoneIntervalData
                                                        If interval IsNot Nothing Then
                                                            ' Each interval is recorded as a dependency of the
                                                            ' time zone under "timezone_id" and is added to lst
                                                            ' after the zone itself.
                                                            timeZoneData.lstDependencies.Add(New BaseDataDependency("timezone_id", interval, ""))
                                                            lst.Add(interval)
                                                        End If
                                                    Next
                                                End If
                                            End If
                                        ElseIf m_lstTypeAreas.Contains(typeId) Then
                                            ' Any typeId found in m_lstTypeAreas, which includes
                                            ' the APB types when listed there, is mapped as a
                                            ' zone.
                                            Dim zoneData As ZoneData = MapZoneData(record)
                                            If zoneData IsNot Nothing Then
                                                lst.Add(zoneData)
                                            End If
                                        End If
                                    End If
                                End If
                        End Select
                    Next
                End If
            Else
                bRet = False
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Failed to Get " + typeId + " - " + ex.Message, LOG_TYPE.ERROR)
        End Try

        Return bRet

    End Function
    ''' <summary>
    ''' Returns Nothing when the query fails. Otherwise it returns the user's active, externally
    ''' linked membership rows that match none of the API memberships, each marked deleted. Example:
    ''' the API gives memberships with external ids A and B, and the database holds prefix&amp;A and
    ''' prefix&amp;C, so only the C row is returned.
    ''' </summary>
    Private Function GetGroupsUsersRemovedForUser(lGroupUserData As List(Of GroupUserData), iUserID As Integer, conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As List(Of GroupUserData)
        Dim lGroupsUsers As DataRowCollection
        Dim lgroupUserRemoved As List(Of GroupUserData) = Nothing
        ' iUserID is an Integer, so concatenating it yields a plain numeric literal in the SQL.
        Dim sSQL = "SELECT * FROM groups_users WHERE user_id=" & iUserID & " AND deleted_at IS NULL AND external_id IS NOT NULL"
        lGroupsUsers = g_dbConn.GetDataRowsBySQL(sSQL, conn, trans, sErr)

        If lGroupsUsers IsNot Nothing Then
            lgroupUserRemoved = New List(Of GroupUserData)
            ' Walks backwards so that RemoveAt does not shift rows that have not been visited yet.
            For x As Integer = lGroupsUsers.Count - 1 To 0 Step -1
                Dim row As DataRow = lGroupsUsers(x)
                Dim bFound As Boolean = False
                For Each groups_user As GroupUserData In lGroupUserData
                    ' Stored external ids carry the prefix from GetExternalIDPrefix, so it is
                    ' added to the API value before comparing.
                    If row("external_id") = GetExternalIDPrefix() & groups_user.external_id Then
                        bFound = True
                        Exit For
                    End If
                Next
                If bFound Then
                    lGroupsUsers.RemoveAt(x)
                End If
            Next

            For Each gu As DataRow In lGroupsUsers
                Dim g As New GroupUserData(gu)
                ' Only deleted_at is set here. The other fields come from the database row as they
                ' stand.
                g.deleted_at = Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert()
                lgroupUserRemoved.Add(g)
            Next
        End If

        Return lgroupUserRemoved
    End Function

    ''' <summary>
    ''' A null object counts as not containing the key, so callers can test nested values without a
    ''' separate null check.
    ''' </summary>
    Private Function IsJsonContainsKey(jsonObject As JObject, key As String) As Boolean
        If jsonObject IsNot Nothing Then
            Return jsonObject.ContainsKey(key)
        End If
        Return False
    End Function


End Class

#Region "Changes to serialization"

Namespace Evmeria.APACS.API

''' <summary>
''' The JSON is produced from the runtime type, so every derived class prints all of its own
''' properties on a new line.
''' </summary>
Public Class TApBaseObject
    Public Overrides Function ToString() As String
        Return vbCrLf & JsonConvert.SerializeObject(Me, Formatting.Indented)
    End Function
End Class

Public Class TApIdObject
    Inherits TApBaseObject
    Public Property Id As UInteger
    Public Property TypeId As String
End Class


Public Class TApError
    Inherits TApBaseObject
    Public Property Source As String
    ''' <summary>
    ''' The numeric fields are Nullable, so values missing from a response stay Nothing instead of
    ''' becoming zero.
    ''' </summary>
    Public Property Number As Nullable(Of UInteger)
    Public Property State As Nullable(Of UInteger)
    Public Property [ErrorClass] As Nullable(Of UInteger)
    Public Property Server As String
    Public Property Message As String
    Public Property Procedure As String
    Public Property LineNumber As Nullable(Of UInteger)
    Public Property Win32ErrorCode As Nullable(Of UInteger)
End Class


Public Class TApInnerException
    Inherits TApBaseObject

    ''' <summary>
    ''' A single inner exception can carry several SQL-style error entries.
    ''' </summary>
    Public Property Errors As List(Of TApError)
    Public Property ClientConnectionId As String
    Public Property ClassName As String
    Public Property Message As String
    Public Property Data As Dictionary(Of String, String)
    ''' <summary>
    ''' Self-referencing type, so a chain of inner exceptions deserializes to any depth.
    ''' </summary>
    Public Property InnerException As TApInnerException
    Public Property HelpURL As String
    Public Property StackTraceString As String
    Public Property RemoteStackTraceString As String
    Public Property RemoteStackIndex As Nullable(Of UInteger)
    Public Property ExceptionMethod As String
    Public Property HResult As Nullable(Of Integer)
    Public Property Source As String
    Public Property WatsonBuckets As String

End Class

Public Class TApExceptionInfo
    Inherits TApBaseObject

    Public Property ClassName As String
    Public Property Message As String
    ''' <summary>
    ''' Data is a plain String here, while TApInnerException holds it as a dictionary.
    ''' </summary>
    Public Property Data As String
    Public Property InnerException As TApInnerException
    Public Property HelpURL As String
    Public Property StackTraceString As String
    Public Property RemoteStackTraceString As String
    Public Property RemoteStackIndex As Nullable(Of UInteger)
    Public Property ExceptionMethod As String
    Public Property HResult As Nullable(Of Integer)
    Public Property Source As String
    Public Property WatsonBuckets As String
    Public Property Sql As String

End Class

''' <summary>
''' Top-level error payload. Full detail, including any SQL text, sits in ExceptionInfo and its
''' nested inner exceptions.
''' </summary>
Public Class TApException
    Inherits TApBaseObject
    Public Property ErrorCode As String
    Public Property Message As String
    Public Property Source As String
    Public Property ExceptionInfo As TApExceptionInfo
End Class

''' <summary>
''' Generic wrapper for list responses. Records matches the "Records" array that the lookups above
''' read from the raw JSON.
''' </summary>
Public Class TApResultList(Of T)
    Inherits TApBaseObject
    Public Property TotalCount As UInteger
    Public Property Records As List(Of T)
End Class

End Namespace

#End Region
