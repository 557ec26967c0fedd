' Runs partial and full user syncs against a Kantech SmartService server, and fetches its sites,
' schedules, access levels, door features, reports and card field labels. UpdateUsersPartial gets
' the card IDs changed since the last sync and downloads each card with its access levels. From
' those cards it derives users, group memberships, badges and pictures, checks them against the
' local database for removals, and reports everything through the Raise* events. Each download
' helper builds a SmartService URL from a suffix template, using the shared m_sSessionKey or a
' given session, and returns the XML response. GetUsers pages through every card with GetFind.
' GetDataFields opens its own login session to list card field labels in the "Name (id)" form that
' GetUsers parses back out of m_htCustomFields keys.
Imports System.Data.Common
Imports System.IO
Imports System.Xml
Imports System.Data
Imports DataManagerBase
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Forms

Partial Public Class KantechDataManager
    Inherits cBaseDataManager

#Region "MLL Specific Functions"
    ''' <summary>
    ''' Returns False only when CheckModified yields Nothing or an exception is caught. Results
    ''' gathered before an exception are still raised after the Try block. dtLastSync is updated by
    ''' reference once the modified list is obtained, so a later exception does not undo that
    ''' update.
    ''' </summary>
    Private Function UpdateUsersPartial(ByRef sErr As String, ByRef dtLastSync As DateTime) As Boolean
        RaiseLoggedEvent("Updating Users Partial", Logging.LOG_TYPE.VERBOSE)

        Dim bReturn As Boolean = True
        Dim lUsersRemovedToReturn As New List(Of BaseData)
        Dim AllModifiedCards As List(Of Integer)
        Dim lGroupsUsersToReturn As New List(Of BaseData)
        Dim lGroupsUsersRemovedToReturn As New List(Of BaseData)
        Dim lBadgesToReturn As New List(Of BaseData)
        Dim lBadgesRemovedToReturn As New List(Of BaseData)
        Dim lPicturesToReturn As New List(Of BaseData)
        Dim lDBData As DbConnection = Nothing

        Try

            ' CheckModified fills lUsersRemovedToReturn and returns the modified card IDs. A
            ' Nothing result means failure, and it exits before dtLastSync is touched.
            AllModifiedCards = CheckModified(OBJECT_NAMES.CARD, dtLastSync, lUsersRemovedToReturn, sErr)

            If AllModifiedCards Is Nothing Then
                Return False
            End If

            ' The new sync time is taken after the modified-since query, before the per-card
            ' downloads.
            dtLastSync = DateTime.Now

            ' Removed users are raised first, before any update event for this pass.
            If (lUsersRemovedToReturn IsNot Nothing AndAlso lUsersRemovedToReturn.Count > 0) Then
                RaiseUsersRemoved(lUsersRemovedToReturn)
                lUsersRemovedToReturn.Clear()
            End If


            Dim lUsers As New List(Of BaseData)
            Dim lUsersModified As New List(Of XElement)
            For Each sCardID In AllModifiedCards

                Dim iErr As Integer = -1
                Dim xnCard As XElement = GetCardWithAccessLevels(CStr(sCardID), sErr, False, iErr)

                ' A positive iErr marks a failed fetch. The card gets one more attempt, this time
                ' with True as the third argument, and iErr is reset so only the second result
                ' counts.
                If iErr > 0 Then
                    ' try again
                    iErr = -1
                    xnCard = GetCardWithAccessLevels(CStr(sCardID), sErr, True, iErr)
                End If

                ' A card is kept only if it came back and its final iErr is below 1. It is added
                ' to lUsersModified even when mapping gives no user, so its groups and badges are
                ' still processed.
                If xnCard IsNot Nothing And iErr < 1 Then
                    Dim mapUser As UserData = KantechMapSingleUser(xnCard, sCardID)
                    If mapUser IsNot Nothing Then
                        lUsers.Add(mapUser)
                    End If

                    lUsersModified.Add(xnCard)
                Else
                    RaiseLoggedEvent("Failed to get user for external Card ID " & sCardID & ". Error- " & sErr, Logging.LOG_TYPE.ERROR)
                End If

            Next

            If (lUsers IsNot Nothing AndAlso lUsers.Count > 0) Then
                ' Users are raised here, inside the Try. Group, badge and picture events are
                ' raised only after the Finally block.
                RaiseUsersUpdated(lUsers, Nothing)
            End If

            If lUsersModified IsNot Nothing AndAlso lUsersModified.Count > 0 Then

                RaiseLoggedEvent("Updating Badges and Groups Users", Logging.LOG_TYPE.VERBOSE)

                ' One connection serves the lookups for every card and is closed and disposed in
                ' Finally.
                lDBData = g_dbConn.CreateDbConnection(sErr)
                lDBData.Open()

                For Each xCard As XElement In lUsersModified

                    If xCard IsNot Nothing Then

                        Dim alGuServer As New List(Of BaseData)
                        'pull the groups users from the card
                        Dim iUserID As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix() & xCard.Elements("ID").Value, "users", "external_id", 1, False, Nothing, Nothing, False)

                        Dim xnGroup As XElement
                        ' Takes every CardAccessLevel descendant of the card. Entries with no
                        ' child elements are skipped by the HasElements check.
                        Dim alXElement As List(Of XElement) = (From ID In xCard.Descendants("CardAccessLevel") Select ID).ToList
                        For Each xnGroup In alXElement

                            If xnGroup.HasElements Then
                                Dim mapGroupsUsers As GroupUserData = KantechMapGroupsUsers(xnGroup, iUserID, lDBData)
                                If mapGroupsUsers IsNot Nothing Then
                                    alGuServer.Add(mapGroupsUsers)
                                End If
                            End If

                        Next

                        If alGuServer.Count > 0 Then
                            lGroupsUsersToReturn.AddRange(alGuServer)
                        End If

                        'compare the GroupsUsers returned from this call, to what the database has.
                        Dim alGrpUsrRemove As List(Of BaseData) = GetGroupsUsersRemovedForUser(alGuServer, iUserID, lDBData, sErr)
                        ' Nothing means the removal lookup failed, which is logged and the card's
                        ' other work continues. An empty list simply means nothing to remove.
                        If alGrpUsrRemove IsNot Nothing Then
                            If alGrpUsrRemove.Count > 0 Then
                                lGroupsUsersRemovedToReturn.AddRange(alGrpUsrRemove)
                            End If
                        Else
                            RaiseLoggedEvent("Failed to get Removed Groups Users for user- " & iUserID & ". Error- " & sErr, Logging.LOG_TYPE.ERROR)
                        End If

                        'Now map Badges
                        Dim alBadgesServer As List(Of BadgeData) = KantechMapBadgePartial(xCard, iUserID)
                        ' A Nothing or empty badge list adds nothing, but the removal check below
                        ' still runs for this user.
                        If alBadgesServer IsNot Nothing Then
                            If alBadgesServer.Count > 0 Then
                                lBadgesToReturn.AddRange(alBadgesServer)
                            End If
                        End If

                        Dim alBadgesRemove As List(Of BaseData) = GetBadgesRemovedForUser(lBadgesToReturn, iUserID, lDBData, sErr)
                        ' As with groups, Nothing from the removal lookup is logged as a failure
                        ' rather than treated as no removals.
                        If alBadgesRemove IsNot Nothing Then
                            If alBadgesRemove.Count > 0 Then
                                lBadgesRemovedToReturn.AddRange(alBadgesRemove)
                            End If
                        Else
                            RaiseLoggedEvent("Failed to get Removed Badges for user- " & iUserID & ". Error- " & sErr, Logging.LOG_TYPE.ERROR)
                        End If

                    End If

                Next

            End If

            ' Pictures are requested for every modified card ID, including cards whose download
            ' failed above. A picture is kept only when its own status is valid.
            If AllModifiedCards.Count > 0 Then

                RaiseLoggedEvent("Updated Pictures", Logging.LOG_TYPE.VERBOSE)

                For Each icardid As Integer In AllModifiedCards
                    Dim iStatusID As Integer = -1
                    Dim MappedPhoto As PictureData = KantechGetPicture(icardid, iStatusID)
                    If (MappedPhoto IsNot Nothing) AndAlso StatusIsValid(iStatusID) Then
                        lPicturesToReturn.Add(MappedPhoto)
                    End If
                Next

            End If

        Catch ex As Exception
            ' Any exception stops the remaining cards and pictures, but the lists filled so far
            ' are still raised below.
            bReturn = False
            RaiseLoggedEvent("Error updating Users in Partial Sync: " & ex.Message, Logging.LOG_TYPE.ERROR)
        Finally
            ' The connection may never have been created when no card was modified, hence the
            ' Nothing check.
            If (lDBData IsNot Nothing) Then
                If (lDBData.State = ConnectionState.Open) Then
                    lDBData.Close()
                End If
                lDBData.Dispose()
                lDBData = Nothing
            End If
        End Try

        ' Events go out in a fixed order: group-users updated, group-users removed, badges
        ' updated, badges removed, pictures. Each one fires only when its list has entries.
        If lGroupsUsersToReturn.Count > 0 Then
            RaiseGroupsUsersUpdated(lGroupsUsersToReturn)
        End If

        If lGroupsUsersRemovedToReturn.Count > 0 Then
            RaiseGroupsUsersRemoved(lGroupsUsersRemovedToReturn)
        End If

        If lBadgesToReturn.Count > 0 Then
            RaiseBadgesUpdated(lBadgesToReturn)
        End If

        If lBadgesRemovedToReturn.Count > 0 Then
            RaiseBadgesRemoved(lBadgesRemovedToReturn)
        End If

        If lPicturesToReturn.Count > 0 Then
            RaisePicturesUpdated(lPicturesToReturn)
        End If

        Return bReturn

    End Function

#End Region

#Region "Kantech Get/download Functions"


    ''' <summary>
    ''' Apart from the session key, the query string is fixed. It returns the raw response and
    ''' status through iStatusID.
    ''' </summary>
    Private Function KantechGetTest(ByRef sErr As String, ByRef iStatusID As Integer) As XElement

        RaiseLoggedEvent("Downloading Test", Logging.LOG_TYPE.VERBOSE)

        ' Every download helper in this region makes the same guard. A blank session key sets sErr
        ' and returns Nothing without sending a request.
        If m_sSessionKey = "" Then
            sErr = "Empty Session Key"
            Return Nothing
        End If

        Dim sSuffix As String = "/SmartService/ListModifiedSince?sdKey={0}&ComponentID=5&TagDate=20190419&TagTime=16:00:00&IncludeUndefined=1&IncludeDefined=1&IncludeDeleted=1"
        Dim astrParams(0) As String
        astrParams(0) = m_sSessionKey

        ' The entries of astrParams line up by index with the {n} placeholders in the suffix.
        Dim sFullPath As String = BuildURL(sSuffix, astrParams)

        RaiseLoggedEvent("Full Path: " & sFullPath, Logging.LOG_TYPE.DEBUG)

        Return GetResponseFromRequestSimple(sFullPath, sErr, iStatusID, "GET", Nothing)

    End Function

    ''' <summary>
    ''' Identical to KantechGetSites except that the session key comes from the caller instead of
    ''' m_sSessionKey. The iErrorCode default of -1 applies when the caller omits it.
    ''' </summary>
    Private Function KantechGetSitesForFrontEnd(ByVal sSession As String, ByRef sErr As String, Optional ByRef iErrorCode As Integer = -1) As XElement

        'http://x.x.x.x:8080/SmartService/Sites?sdKey={0}

        RaiseLoggedEvent("Downloading Sites", Logging.LOG_TYPE.VERBOSE)

        If sSession = "" Then
            sErr = "Empty Session Key"
            Return Nothing
        End If

        Dim sSuffix As String = "/SmartService/Sites?sdKey={0}"
        Dim astrParams(0) As String
        astrParams(0) = sSession

        Dim sFullPath As String = BuildURL(sSuffix, astrParams)

        RaiseLoggedEvent("Full Path: " & sFullPath, Logging.LOG_TYPE.DEBUG)

        Dim xnSites As XElement = GetResponseFromRequestSimple(sFullPath, sErr, iErrorCode, "GET", Nothing)

        Return xnSites

    End Function

    ''' <summary>
    ''' Uses the shared m_sSessionKey, so it needs an active session from an earlier login.
    ''' </summary>
    Private Function KantechGetSites(ByRef sErr As String, Optional ByRef iErrorCode As Integer = -1) As XElement

        'http://x.x.x.x:8080/SmartService/Sites?sdKey={0}

        RaiseLoggedEvent("Downloading Sites", Logging.LOG_TYPE.VERBOSE)

        If m_sSessionKey = "" Then
            sErr = "Empty Session Key"
            Return Nothing
        End If

        Dim sSuffix As String = "/SmartService/Sites?sdKey={0}"
        Dim astrParams(0) As String
        astrParams(0) = m_sSessionKey

        Dim sFullPath As String = BuildURL(sSuffix, astrParams)

        RaiseLoggedEvent("Full Path: " & sFullPath, Logging.LOG_TYPE.DEBUG)

        Dim xnSites As XElement = GetResponseFromRequestSimple(sFullPath, sErr, iErrorCode, "GET", Nothing)

        Return xnSites

    End Function

    ''' <summary>
    ''' Asks for report messages in a window from dtLastAccessGranted up to DateTime.Now, taken once
    ''' at the call. Both ends are split into date and time strings by GetFormattedDatetimeString
    ''' with the same flag.
    ''' </summary>
    Public Function KantechGetReportID(ByRef sErr As String, ByVal dtLastAccessGranted As DateTime, Optional ByRef iErrorCode As Integer = -1) As XElement

        RaiseLoggedEvent("Downloading Report", Logging.LOG_TYPE.VERBOSE)

        If m_sSessionKey = "" Then
            sErr = "Empty Session Key"
            Return Nothing
        End If

        Dim str_date As String = ""
        Dim str_time As String = ""
        Dim str_end_date As String = ""
        Dim str_end_time As String = ""
        Dim sStoppingAt As DateTime = DateTime.Now
        GetFormattedDatetimeString(dtLastAccessGranted, str_date, str_time, True)
        GetFormattedDatetimeString(sStoppingAt, str_end_date, str_end_time, True)

        Dim sSuffix As String = "/SmartService/QuickReportMessages?sdKey={0}&EventSelection={1}&EventType={2}&StartDate={3}&StartTime={4}&EndDate={5}&EndTime={6}"
        Dim astrParams(6) As String
        astrParams(0) = m_sSessionKey
        astrParams(1) = "1" 'All events
        astrParams(2) = "0" 'type

        astrParams(3) = str_time
        astrParams(4) = str_date
        astrParams(5) = str_end_time
        astrParams(6) = str_end_date

        Dim sFullPath As String = BuildURL(sSuffix, astrParams)

        RaiseLoggedEvent("Full Path: " & sFullPath, Logging.LOG_TYPE.DEBUG)

        Return GetResponseFromRequestSimple(sFullPath, sErr, iErrorCode, "GET", Nothing)

    End Function

    ''' <summary>
    ''' Single-placeholder request, and the SmartService status is returned through iStatusID.
    ''' </summary>
    Private Function KantechGetDoorsFeatures(ByRef sErr As String, ByRef iStatusID As Integer) As XElement

        RaiseLoggedEvent("Downloading Doors Features", Logging.LOG_TYPE.VERBOSE)

        If m_sSessionKey = "" Then
            sErr = "Empty Session Key"
            Return Nothing
        End If

        Dim sSuffix As String = "/SmartService/DoorsFeatures?sdKey={0}"
        Dim astrParams(0) As String
        astrParams(0) = m_sSessionKey

        Dim sFullPath As String = BuildURL(sSuffix, astrParams)

        RaiseLoggedEvent("Full Path: " & sFullPath, Logging.LOG_TYPE.DEBUG)

        Return GetResponseFromRequestSimple(sFullPath, sErr, iStatusID, "GET", Nothing)

    End Function

    ''' <summary>
    ''' The site ID goes into the path and the session key into the query, so placeholder 0 is the
    ''' site and 1 is the key.
    ''' </summary>
    Private Function KantechGetSchedules(ByVal sSiteID As String, ByRef sErr As String, ByRef iStatusID As Integer) As XElement

        'Gets all schedules from the Kantech system

        RaiseLoggedEvent("Downloading Schedules", Logging.LOG_TYPE.VERBOSE)

        If m_sSessionKey = "" Then
            sErr = "Empty Session Key"
            Return Nothing
        End If

        Dim sSuffix As String = "/SmartService/Sites/{0}/Schedules?sdKey={1}"
        Dim astrParams(1) As String
        astrParams(0) = sSiteID
        astrParams(1) = m_sSessionKey

        Dim sFullPath As String = BuildURL(sSuffix, astrParams)

        RaiseLoggedEvent("Full Path: " & sFullPath, Logging.LOG_TYPE.DEBUG)

        Return GetResponseFromRequestSimple(sFullPath, sErr, iStatusID, "GET", Nothing)

    End Function

    ''' <summary>
    ''' The external schedule ID fills the path segment. The response carries that schedule's
    ''' details.
    ''' </summary>
    Private Function KantechGetScheduleIntervals(ByVal sTZExternal As String, ByRef sErr As String, ByRef iStatusID As Integer) As XElement

        'Gets all intervals from the Kantech system

        RaiseLoggedEvent("Downloading Schedules", Logging.LOG_TYPE.VERBOSE)

        If m_sSessionKey = "" Then
            sErr = "Empty Session Key"
            Return Nothing
        End If

        Dim sSuffix As String = "/SmartService/Schedules/{0}?sdKey={1}"
        Dim astrParams(1) As String
        astrParams(0) = sTZExternal
        astrParams(1) = m_sSessionKey

        Dim sFullPath As String = BuildURL(sSuffix, astrParams)

        RaiseLoggedEvent("Full Path: " & sFullPath, Logging.LOG_TYPE.DEBUG)

        Return GetResponseFromRequestSimple(sFullPath, sErr, iStatusID, "GET", Nothing)

    End Function

    ''' <summary>
    ''' The external group ID is used as the access level ID in the path.
    ''' </summary>
    Private Function KantechGetGroupsReaders(sExternalGroupID As String, ByRef sErr As String, ByRef iStatusID As Integer) As XElement

        'Gets all members of a given group

        RaiseLoggedEvent("Downloading Groups Readers", Logging.LOG_TYPE.VERBOSE)

        If m_sSessionKey = "" Then
            sErr = "Empty Session Key"
            Return Nothing
        End If

        Dim sSuffix As String = "/SmartService/AccessLevels/{0}?sdKey={1}"
        Dim astrParams(1) As String
        astrParams(0) = sExternalGroupID
        astrParams(1) = m_sSessionKey

        Dim sFullPath As String = BuildURL(sSuffix, astrParams)

        RaiseLoggedEvent("Full Path: " & sFullPath, Logging.LOG_TYPE.DEBUG)

        Return GetResponseFromRequestSimple(sFullPath, sErr, iStatusID, "GET", Nothing)

    End Function

    ''' <summary>
    ''' Same pattern with no ID. It returns the whole access level list in one response.
    ''' </summary>
    Private Function KantechGetAccessLevels(ByRef sErr As String, ByRef iStatusID As Integer) As XElement

        'Gets all access levels from the Kantech system

        RaiseLoggedEvent("Downloading Access Levels", Logging.LOG_TYPE.VERBOSE)

        If m_sSessionKey = "" Then
            sErr = "Empty Session Key"
            Return Nothing
        End If

        Dim sSuffix As String = "/SmartService/AccessLevels?sdKey={0}"
        Dim astrParams(0) As String
        astrParams(0) = m_sSessionKey

        Dim sFullPath As String = BuildURL(sSuffix, astrParams)

        RaiseLoggedEvent("Full Path: " & sFullPath, Logging.LOG_TYPE.DEBUG)

        Return GetResponseFromRequestSimple(sFullPath, sErr, iStatusID, "GET", Nothing)

    End Function


#End Region


#Region "Remaining mll private functions."

    ''' <summary>
    ''' Downloads all cards in pages of m_iUsersPerCycle rows. Each page's users are raised as
    ''' updated and also appended to the returned list. Nothing is returned for a blank key or a
    ''' parse error, though pages already raised stay raised.
    ''' </summary>
    Private Function GetUsers(ByRef sErr As String,
                             ByRef iStatusID As Integer) As List(Of BaseData)

        Dim lUsers As New List(Of BaseData)
        Dim lUsersToReturn As New List(Of BaseData)

        If (m_sSessionKey = "") Then
            sErr = "Empty Session Key"
            Return Nothing
        End If

        ' The scheme is prepended only when m_sURL does not already contain it.
        Dim sPreamble As String = "http://"
        If m_bUseHTTPS Then
            sPreamble = "https://"
        End If

        Dim sSuffix As String = "/SmartService/GetFind?sdKey={0}&componentId=5&contains=0&ListStartValue={1}&numberToRead={2}&listIndex=USERNAME"

        ' Each key is expected to end in "(id)" as built by GetDataFields. The id between the
        ' last "(" and the closing ")" is appended to "CardInfo", so "Department (3)" adds
        ' "CardInfo3". Keys without "(" are skipped, and the trailing comma is trimmed.
        If m_htCustomFields IsNot Nothing AndAlso m_htCustomFields.Count > 0 Then
            sSuffix &= "&extraFields="
            For Each sKey As String In m_htCustomFields.Keys
                Dim iLastOpen As Integer = sKey.LastIndexOf("(")
                If iLastOpen > -1 Then
                    sSuffix &= "CardInfo" & sKey.Substring(iLastOpen + 1).TrimEnd(")"c) & ","
                End If
            Next
            sSuffix = sSuffix.TrimEnd(","c)
        End If

        Dim iUsersPerCycle As Integer = m_iUsersPerCycle
        Dim astrParams(2) As String
        astrParams(0) = m_sSessionKey
        astrParams(1) = 0 'Primary Key value, always zero to start until we get all users
        astrParams(2) = iUsersPerCycle 'batch number to pull

        Dim sFullPath As String
        Dim iCurrentCount As Integer = 0 'Total users to pull from system
        Dim iTmpUserCount As Integer 'value passed by reference below, represents user counts downloaded at a specific time
        Dim bDone As Boolean = False

        ' The loop ends when a page comes back short or when a request returns an invalid status.
        While Not bDone

            RaiseLoggedEvent("Downloading " & iUsersPerCycle & " Users beginning with Primary Key " & astrParams(1), Logging.LOG_TYPE.VERBOSE)

            sFullPath = If(m_sURL.Contains(sPreamble), m_sURL, sPreamble & m_sURL) & String.Format(sSuffix, astrParams)
            RaiseLoggedEvent("Full Path: " & sFullPath, Logging.LOG_TYPE.DEBUG)


            Dim xnCards As XElement = GetResponseFromRequestSimple(sFullPath, sErr, iStatusID, "GET", Nothing)
            ' On a bad status the loop exits and the users gathered so far are still returned, not
            ' Nothing.
            If Not StatusIsValid(iStatusID) Then
                RaiseLoggedEvent("We may have not pulled all badges.  Badges will not be removed.  Smartlink error message- " & GetSmartLinkErrorMessage(iStatusID), Logging.LOG_TYPE.ERROR)
                Exit While
            End If

            iTmpUserCount = 0

            Try

                ' If xnCards is Nothing, the exception is caught below and the method returns
                ' Nothing.
                If (xnCards.HasElements = True) Then

                    For Each xCard As XElement In xnCards.Elements(XName.Get("SmartLinkDataRow"))

                        ' Each item adds its first string as key and its first value as value.
                        ' Hashtable.Add throws on a duplicate name, and indexing an empty list
                        ' throws, so either case ends the download through the Catch.
                        Dim hshProps As New Hashtable
                        For Each xItems As XElement In xCard.Elements(XName.Get("item"))
                            Dim alnames As List(Of String) = (From s In xItems.Descendants("string") Select s.Value).ToList
                            Dim alvalues As List(Of String) = (From s In xItems.Descendants("value") Select s.Value).ToList
                            hshProps.Add(alnames(0), alvalues(0))
                        Next
                        Dim MappedUser As BaseData = KantechMapUsers(hshProps)

                        If MappedUser IsNot Nothing Then
                            lUsers.Add(MappedUser)
                        End If

                        ' Rows are counted whether or not they mapped to a user, so the page-size
                        ' test reflects rows returned.
                        iTmpUserCount += 1

                    Next

                End If

            Catch ex As Exception

                sErr = "Failed to Parse XML Card Document: " & ex.Message
                Return Nothing

            End Try

            iCurrentCount += iTmpUserCount

            ' For example, with m_iUsersPerCycle at 100, a page of 100 rows continues and a page
            ' of 37 ends the loop. With exactly 200 cards, a third request returns 0 rows and ends
            ' without the download message.
            If (iTmpUserCount < iUsersPerCycle) Then

                bDone = True

                If iTmpUserCount > 0 Then
                    RaiseLoggedEvent("Downloaded " & iTmpUserCount & " User(s). " & iCurrentCount & " Total.", Logging.LOG_TYPE.VERBOSE)
                End If

            ElseIf (iTmpUserCount = iUsersPerCycle) Then

                RaiseLoggedEvent("Downloaded " & iUsersPerCycle & " Users. " & iCurrentCount & " Total.", Logging.LOG_TYPE.VERBOSE)

            End If

            If lUsers.Count > 0 Then
                ' The next request starts from the last mapped user's external_id, converted with
                ' -1 as the fallback when it is null.
                astrParams(1) = NullToInteger(lUsers.Item(lUsers.Count - 1).external_id, -1)
            End If

            If lUsers.Count > 0 Then
                ' This runs before the page is added to the return list and cleared, so each user
                ' is raised once per page.
                RaiseUsersUpdated(lUsers, Nothing)
                lUsersToReturn.AddRange(lUsers)
                lUsers.Clear()
            End If

        End While

        RaiseLoggedEvent(lUsersToReturn.Count & " Users Download", Logging.LOG_TYPE.VERBOSE)

        Return lUsersToReturn

    End Function

#End Region

    ''' <summary>
    ''' Logs in with SendLogin to get a separate session and logs that session out on every return
    ''' path after a successful login. It returns Nothing when login or parsing fails, and an empty
    ''' list when the request status is invalid.
    ''' </summary>
    Public Function GetDataFields() As List(Of String)

        Dim lDataFields As New List(Of String)

        Dim iStatusID As Integer = -1
        Dim sErr As String = ""

        'Login to get the session ID
        Dim sActiveSession As String = SendLogin(sErr)
        If sActiveSession = "" Then
            RaiseLoggedEvent("No valid session.", Logging.LOG_TYPE.ERROR)
            Return Nothing
        End If

        Dim sPreamble As String = "http://"
        If m_bUseHTTPS Then
            sPreamble = "https://"
        End If

        Dim sSuffix As String = "/SmartService/CardInfoLabels?sdKey={0}"

        Dim astrParams(0) As String
        astrParams(0) = sActiveSession

        RaiseLoggedEvent("Downloading Card Extended Fields", Logging.LOG_TYPE.VERBOSE)

        Dim sFullPath As String
        sFullPath = If(m_sURL.Contains(sPreamble), m_sURL, sPreamble & m_sURL) & String.Format(sSuffix, astrParams)
        RaiseLoggedEvent("Full Path: " & sFullPath, Logging.LOG_TYPE.DEBUG)

        Dim xnCards As XElement = GetResponseFromRequestSimple(sFullPath, sErr, iStatusID, "GET", Nothing)
        If Not StatusIsValid(iStatusID) Then
            RaiseLoggedEvent("Failed to pull card field info.  Smartlink error message- " & GetSmartLinkErrorMessage(iStatusID), Logging.LOG_TYPE.ERROR)
            SendLogOut(sErr, sActiveSession)
            Return lDataFields
        End If

        Dim iCount As Integer = 0

        Try

            If (xnCards.HasElements = True) Then

                For Each xCard As XElement In xnCards.Elements(XName.Get("CardInfoLabel"))

                    ' Value on an Elements query gives the first matching element's text. For
                    ' example, PrimaryName "Department" with CardInfoId "3" becomes "Department
                    ' (3)".
                    Dim sLabel As String = xCard.Elements(XName.Get("PrimaryName")).Value & " (" & xCard.Elements(XName.Get("CardInfoId")).Value & ")"
                    lDataFields.Add(sLabel)

                    iCount += 1

                Next

            End If

        Catch ex As Exception

            sErr = "Failed to Parse XML Card Document: " & ex.Message
            SendLogOut(sErr, sActiveSession)
            Return Nothing

        End Try

        ' Logout happens before the count is logged and the labels returned.
        SendLogOut(sErr, sActiveSession)
        RaiseLoggedEvent("Found " & iCount & " Card Fields Total.", Logging.LOG_TYPE.VERBOSE)

        Return lDataFields

    End Function

End Class
