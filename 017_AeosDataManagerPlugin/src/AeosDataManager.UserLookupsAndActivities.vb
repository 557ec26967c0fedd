' Builds lists of BaseData records (users, badges, pictures, group-user links and deletion
' markers) from the access-control SOAP service's XML responses and the local database, and pulls
' badge events into activity records. A badge-issue event enters through
' UpdateBadgeAndUserWithCarrierId, and user responses enter through ParseUserSoapResponse. Both
' map the user first, then call LookUpUserPicture and LookUpUserTemplates, which append the user's
' dependents to the shared lst. LookUpUserGroups must run last, because it resolves ids for the
' GroupUserData already in lst and marks stale local links deleted. GetActivitiesFromDM is
' independent: it caches local users and badges, requests events from a clamped UTC window and
' raises the mapped activities.
#Region " Imports "
Imports System
Imports System.Xml
Imports System.Xml.XPath
Imports System.Data
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization
Imports System.Drawing
Imports System.Drawing.Imaging

Imports DataManagerBase
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Models
#End Region

Partial Public Class AeosDataManager
    Inherits cBaseDataManager

#Region " Local Variables "
    ''' <summary>
    ''' Has no time-zone suffix, so the UTC value from GetActivitiesFromDM is sent as bare clock
    ''' time in 24-hour form; 2:05:09 PM UTC gives "…T14:05:09".
    ''' </summary>
    Private Const ISO_DATE_STRING As String = "yyyy-MM-ddTHH:mm:ss"

#End Region


#Region " Private Functions "
    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a single-quoted SQL literal: O'Brien
    ''' becomes O''Brien. Nothing becomes an empty string, so the query then compares against ''.
    ''' </summary>
    Private Shared Function SqlQuote(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' arParts(14) holds the carrier id, so arParts needs at least 15 elements. Returns False when
    ''' the service gives no user or badge response, or when a badge cannot be mapped, and True
    ''' otherwise, including when no user could be mapped. sErr is passed ByVal, so database error
    ''' text never reaches the caller.
    ''' </summary>
    Private Function UpdateBadgeAndUserWithCarrierId(ByVal arParts() As String, ByVal badgeTypeName As String, ByVal lst As List(Of BaseData), ByVal conn As Data.Common.DbConnection, ByVal trans As Data.Common.DbTransaction, ByVal sErr As String) As Boolean
        Dim ud As UserData = Nothing
        ' The carrier id is compared with external_id exactly as given, with no prefix added. When
        ' several rows match, only the first is used.
        Dim dr As DataRowCollection = g_dbConn.GetDataRowsBySQL("select * from users where external_id ='" & SqlQuote(arParts(14).ToString) & "' " & "AND deleted_at IS NULL and external_id IS NOT NULL", conn, trans, sErr)
        If (dr IsNot Nothing) AndAlso (dr.Count > 0) Then
            ud = New UserData(dr.Item(0)) 'Use existing user
        Else
            ' The fallback lookup parses the carrier id as an Integer, so a non-numeric value
            ' throws a FormatException out of this method.
            Dim soapRequest As String = getSoapRequestXmlForSingleUser("", "", Integer.Parse(arParts(14)), -1)
            Dim s As String = callSoapRequest(soapRequest, "")
            If (s Is Nothing) Then
                RaiseLoggedEvent("Badge user data not found for user " + arParts(14).ToString, LOG_TYPE.WARNING)
                Return (False)
            End If
            Dim d As XmlDocument = New XmlDocument()
            d.LoadXml(s)
            Dim nsManager As XmlNamespaceManager = New XmlNamespaceManager(d.NameTable)
            nsManager.AddNamespace("soap", "http://schemas.xmlsoap.org/soap/envelope/")
            nsManager.AddNamespace("aeosws", "http://www.nedap.com/aeosws/schema")
            Dim userNode As XmlNode = d.SelectSingleNode("//aeosws:Person", nsManager)
            If (userNode Is Nothing) Then
                RaiseLoggedEvent("Badge user data not found:", LOG_TYPE.WARNING)
                Return (False)
            End If
            ud = NedapMapUser(userNode, nsManager)
        End If
        If (ud Is Nothing) Then
            RaiseLoggedEvent("Badge user data not found:", LOG_TYPE.WARNING)
            Return (True)
        End If
        ' The user is added before its badges, so it precedes them in lst.
        lst.Add(ud)
        Dim soapRequestBadge As String = getSoapRequestXml("CarrierIdToken", Nothing, Nothing, arParts(14).ToString, -1, 1000)
        'Sync badge info 
        Dim s1 As String = callSoapRequest(soapRequestBadge, "")

        If s1 Is Nothing Then
            RaiseLoggedEvent("Badge data not found:", LOG_TYPE.WARNING)
            Return (False)
        End If

        'Sync to existing badge type in DM
        Dim hshBadgeTypes As Hashtable = New Hashtable
        ' Badge types are keyed by their external_id with the DM prefix stripped, so NedapMapBadge
        ' can match the service's unprefixed type ids; a later row with the same key overwrites an
        ' earlier one.
        Dim sql2 As String = "SELECT * from badge_types where external_id IS NOT NULL and deleted_at IS NULL"
        Dim DrowCol As DataRowCollection = g_dbConn.GetDataRowsBySQL(sql2, conn, trans, sErr)
        For Each dr1 As DataRow In DrowCol
            hshBadgeTypes.Item(RemoveDMPrefix(NullToString(dr1("external_id"), ""))) = New BadgeTypeData(dr1)
        Next

        Dim d1 As XmlDocument = New XmlDocument()
        d1.LoadXml(s1)
        Dim nsManager1 As XmlNamespaceManager = New XmlNamespaceManager(d1.NameTable)
        nsManager1.AddNamespace("aeosws", "http://www.nedap.com/aeosws/schema")

        Dim nodeList As XmlNodeList
        ' Each Identifier element in the token response becomes one BadgeData for this user.
        nodeList = d1.SelectNodes("//aeosws:IdentifierList/aeosws:Identifier", nsManager1)
        For Each snode As XmlNode In nodeList
            If (snode Is Nothing) Then
                RaiseLoggedEvent("Badge data not found:", LOG_TYPE.WARNING)
                Return (False)
            End If
            Dim bd As BadgeData = NedapMapBadge(snode, hshBadgeTypes, -1L, nsManager1)
            If (bd Is Nothing) Then
                RaiseLoggedEvent("Badge data not found:", LOG_TYPE.WARNING)
                Return (False)
            End If
            ' An empty selection list accepts every badge. Otherwise, a badge is kept only when
            ' its external_data_2 is in the list. A rejected badge is logged and skipped without
            ' failing the method.
            If (m_lstIdentifiesTypesSelected.Count > 0) Then
                'Check if the badge type is checked.
                If (m_lstIdentifiesTypesSelected.Contains(bd.external_data_2)) Then
                    ud.lstDependencies.Add(New BaseDataDependency("user_id", bd, ""))
                    lst.Add(bd)
                Else
                    RaiseLoggedEvent("Badge type is not selected on the identifiers type list. So ignoring the badge:", LOG_TYPE.WARNING)
                End If
            Else
                'There are no idlist types selected. Send the badge.
                ud.lstDependencies.Add(New BaseDataDependency("user_id", bd, ""))
                lst.Add(bd)
            End If

            ' This block sits inside the identifier loop, so the picture, profile and group
            ' lookups run once per identifier processed, not once per user.
            If (m_bProcessUsersInBadgeIssueEvents = True) Then
                'Add user image and templates
                LookUpUserPicture(lst, ud)
                LookUpUserTemplates(lst, ud, conn, trans, sErr)
                LookUpUserGroups(lst, conn, trans, sErr)
            End If
        Next
        Return (True)
    End Function

    ''' <summary>
    ''' bRet is a String, so the Boolean assignments store "True" or "False". In visitor mode, a
    ''' response without soap:Body/aeosws:VisitorList leaves vList as Nothing, and reading its
    ''' ChildNodes throws.
    ''' </summary>
    Private Sub ParseUserSoapResponse(ByRef userSoapResponse As String, ByRef lst As List(Of BaseData), ByRef conn As Data.Common.DbConnection, ByRef trans As Data.Common.DbTransaction, ByRef sErr As String, ByRef bRet As String, Optional visitor As Boolean = False)
        If (userSoapResponse IsNot Nothing) Then
            Dim d As XmlDocument = New XmlDocument()
            d.LoadXml(userSoapResponse)
            Dim nsManager As XmlNamespaceManager = New XmlNamespaceManager(d.NameTable)
            nsManager.AddNamespace("soap", "http://schemas.xmlsoap.org/soap/envelope/")
            nsManager.AddNamespace("aeosws", "http://www.nedap.com/aeosws/schema")
            If visitor Then
                Dim vList As XmlNode = d.DocumentElement.SelectSingleNode("soap:Body/aeosws:VisitorList", nsManager)
                For Each vNode As XmlNode In vList.ChildNodes
                    Dim nodes As XmlNodeList = vNode.SelectNodes("aeosws:VisitorInfo", nsManager)
                    parseSingleUser(nodes, nsManager, lst, conn, trans, sErr)
                Next
            Else
                Dim nodes As XmlNodeList = d.SelectNodes("//aeosws:PersonList/aeosws:Person", nsManager)
                parseSingleUser(nodes, nsManager, lst, conn, trans, sErr)
            End If
            ' Runs after every user is parsed, so the GroupUserData added by LookUpUserTemplates
            ' for all users is already in lst.
            LookUpUserGroups(lst, conn, trans, sErr)
            bRet = True
        Else
            bRet = False
        End If
    End Sub

    ''' <summary>
    ''' For each mapped user, the user is appended first and then its pictures and group links; a
    ''' node that maps to Nothing is skipped with no lookups.
    ''' </summary>
    Private Sub parseSingleUser(ByRef userList As XmlNodeList, ByRef nsManager As XmlNamespaceManager, ByRef lst As List(Of BaseData), ByRef conn As Data.Common.DbConnection, ByRef trans As Data.Common.DbTransaction, ByRef sErr As String)
        For Each pNode As XmlNode In userList
            Dim ud As UserData = NedapMapUser(pNode, nsManager)
            If (ud IsNot Nothing) Then
                If (ud IsNot Nothing) Then lst.Add(ud)
                LookUpUserPicture(lst, ud)
                LookUpUserTemplates(lst, ud, conn, trans, sErr)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fetches images by the user's unprefixed external id. Each AllImages element becomes a
    ''' PictureData that carries the user's external_id and is registered as a user_id dependency. A
    ''' response with no AllImages adds one deletion marker instead, and a Nothing response adds
    ''' nothing, so a failed call is never read as "no pictures".
    ''' </summary>
    Private Sub LookUpUserPicture(ByRef lst As List(Of BaseData), ByRef ud As UserData)
        If m_bDownloadPicturesInEvents Then
            RaiseLoggedEvent("Getting CarrierIdImage for Carrier ID: " + ud.external_id, LOG_TYPE.WARNING)

            Dim soapRequest As String = getSoapRequestXml("CarrierIdImage", Nothing, Nothing, RemoveDMPrefix(ud.external_id), -1, 1000)
            Dim s As String = callSoapRequest(soapRequest, "")

            If s IsNot Nothing Then
                Dim d As XmlDocument = New XmlDocument()
                d.LoadXml(s)
                Dim nsManager As XmlNamespaceManager = New XmlNamespaceManager(d.NameTable)
                nsManager.AddNamespace("soap", "http://schemas.xmlsoap.org/soap/envelope/")
                nsManager.AddNamespace("aeosws", "http://www.nedap.com/aeosws/schema")
                Dim picNode As XmlNodeList = d.SelectNodes("//aeosws:AllImages", nsManager)

                If picNode.Count > 0 Then
                    For Each snode As XmlNode In picNode
                        Dim pd As PictureData = NedapMapPicture(snode, nsManager)
                        If pd IsNot Nothing Then
                            pd.external_id = ud.external_id
                            ud.lstDependencies.Add(New BaseDataDependency("user_id", pd, ""))
                            lst.Add(pd)
                        End If
                    Next
                Else ' Delete All images
                    ' The deletion marker carries only external_id and deleted_at, and is added to
                    ' lst without being registered as a dependency of the user.
                    Dim pd As New PictureData
                    pd.external_id = ud.external_id
                    pd.deleted_at = Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert()
                    lst.Add(pd)
                    Return
                End If

            End If
        Else
            RaiseLoggedEvent("Getting CarrierIdImage Disabled: ", LOG_TYPE.WARNING)
        End If
    End Sub

    ''' <summary>
    ''' Despite its name, this method syncs group membership from the CarrierIdProfile response. If
    ''' the response maps to no group links, every active local groups_users row for this carrier
    ''' gets deleted_at set and is appended. A Nothing response changes nothing.
    ''' </summary>
    Private Sub LookUpUserTemplates(ByRef lst As List(Of BaseData), ByRef ud As UserData, ByRef conn As Data.Common.DbConnection, ByRef trans As Data.Common.DbTransaction, ByRef sErr As String)
        RaiseLoggedEvent("Getting ProfileInfo for Carrier ID: " + ud.external_id, LOG_TYPE.WARNING)

        Dim soapRequest As String = getSoapRequestXml("CarrierIdProfile", Nothing, Nothing, RemoveDMPrefix(ud.external_id), -1, 1000)
        Dim s As String = callSoapRequest(soapRequest, "")

        'Group User Sync
        If s IsNot Nothing Then
            Dim d As XmlDocument = New XmlDocument()
            d.LoadXml(s)
            Dim nsManager As XmlNamespaceManager = New XmlNamespaceManager(d.NameTable)
            nsManager.AddNamespace("soap", "http://schemas.xmlsoap.org/soap/envelope/")
            nsManager.AddNamespace("aeosws", "http://www.nedap.com/aeosws/schema")
            Dim node As XmlNode
            node = d.SelectSingleNode("//aeosws:ProfileResult", nsManager)
            Dim lstGroupUser As List(Of GroupUserData) = NedapMapGroupUser(node, nsManager)
            If lstGroupUser IsNot Nothing AndAlso lstGroupUser.Count > 0 Then
                lst.AddRange(lstGroupUser)
            Else
                RaiseLoggedEvent("No groups found for the user. Carrier ID: " & ud.external_id, LOG_TYPE.WARNING)
                ' Get Existing Groups for the user and send a delete 
                Dim sql As String = "SELECT * FROM groups_users WHERE external_data='" & SqlQuote(RemoveDMPrefix(ud.external_id)) & "' AND deleted_at IS NULL AND external_id IS NOT NULL"
                Dim dr As DataRowCollection = g_dbConn.GetDataRowsBySQL(sql, conn, trans, sErr)
                If (dr IsNot Nothing) AndAlso (dr.Count > 0) Then
                    For Each row As DataRow In dr
                        Dim grpUser As New GroupUserData(row)
                        grpUser.deleted_at = Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert()
                        lst.Add(grpUser)
                    Next
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' For each GroupUserData in lst, this fills user_id and group_id from local rows looked up by
    ''' prefixed external ids. It then marks deleted any active local link of the first collected
    ''' carrier whose group is not among the collected links.
    ''' </summary>
    Private Sub LookUpUserGroups(ByRef lst As List(Of BaseData), ByRef conn As Data.Common.DbConnection, ByRef trans As Data.Common.DbTransaction, ByRef sErr As String)
        Dim groupUsers As New List(Of GroupUserData)

        For Each bd As BaseData In lst
            If TypeOf bd Is GroupUserData Then
                Dim guData As GroupUserData = DirectCast(bd, GroupUserData)

                'Set the user_id for group user
                Dim sql As String = "SELECT id FROM users WHERE external_id = '" & SqlQuote(GetExternalIDPrefix() & RemoveDMPrefix(guData.external_data)) & "' AND deleted_at IS NULL AND external_id IS NOT NULL"
                Dim dr As DataRowCollection = g_dbConn.GetDataRowsBySQL(sql, conn, trans, sErr)
                If (dr IsNot Nothing) AndAlso (dr.Count > 0) Then
                    ' A NULL id becomes -1 through NullToInteger.
                    guData.user_id = NullToInteger(dr(0)("id"), -1)
                Else
                    ' If the user is not stored locally yet, the link becomes a user_id dependency
                    ' of the UserData in lst for the link's carrier.
                    For Each bdUser As BaseData In lst
                        ' external_data is compared as stored, so this matches only when the
                        ' link's carrier id carries no prefix. Every matching UserData gets the
                        ' link as a user_id dependency.
                        If TypeOf bdUser Is UserData AndAlso RemoveDMPrefix(bdUser.external_id) = guData.external_data Then
                            DirectCast(bdUser, UserData).lstDependencies.Add(New BaseDataDependency("user_id", bd, ""))
                        End If
                    Next
                End If

                'Set the group_id for group user 
                Dim sql1 As String = "SELECT id FROM groups WHERE external_id = '" & SqlQuote(GetExternalIDPrefix() & RemoveDMPrefix(guData.external_data_2)) & "' AND deleted_at IS NULL AND external_id IS NOT NULL"
                Dim dr1 As DataRowCollection = g_dbConn.GetDataRowsBySQL(sql1, conn, trans, sErr)
                If (dr1 IsNot Nothing) AndAlso (dr1.Count > 0) Then
                    ' When the group is not stored locally, group_id keeps whatever value the
                    ' mapper set.
                    guData.group_id = NullToInteger(dr1(0)("id"), -1)
                End If

                groupUsers.Add(guData)
            End If
        Next

        ' Deletions are appended only after the loop over lst has finished, because adding to a
        ' List(Of T) during For Each throws InvalidOperationException. Only the carrier of the
        ' first collected link is reconciled. For example, with collected links to groups A and B
        ' and local rows for A and C, only the row for C is marked deleted and added.
        If groupUsers.Count > 0 Then
            Dim carrierId As String = RemoveDMPrefix(groupUsers(0).external_data)
            Dim sql As String = "SELECT * FROM groups_users WHERE external_data='" & SqlQuote(carrierId) & "' AND deleted_at IS NULL AND external_id IS NOT NULL"
            Dim dr As DataRowCollection = g_dbConn.GetDataRowsBySQL(sql, conn, trans, sErr)
            If (dr IsNot Nothing) AndAlso (dr.Count > 0) Then
                For Each row As DataRow In dr
                    Dim grpUser As New GroupUserData(row)
                    If Not groupUsers.Exists(Function(gd) gd.external_data_2 = grpUser.external_data_2) Then
                        grpUser.deleted_at = Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert()
                        lst.Add(grpUser)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Parses text of the form "Lastname, Firstname Middle": the part before the first comma is
    ''' last_name, and the first space-separated word after it is first_name. Blank input or a blank
    ''' last name returns Nothing; last_name is not trimmed.
    ''' </summary>
    Private Function getUserDataFromMessage(userData As String) As UserData
        If String.IsNullOrWhiteSpace(userData) Then
            Return Nothing
        Else
            Dim arData() As String = userData.Split(New Char() {","c})
            If arData Is Nothing OrElse arData.Length = 0 Then Return Nothing

            Dim last_name As String = arData(0)
            If String.IsNullOrWhiteSpace(last_name) Then Return Nothing

            Dim first_name As String = ""
            If arData.Length > 1 Then
                first_name = arData(1).Trim.Split(New Char() {" "c})(0)
            End If

            Return New UserData() With {
                .last_name = last_name,
                .first_name = first_name
            }
        End If
    End Function

    ''' <summary>
    ''' Uses only row 0, so drcUsers must hold at least one row. An id of -1 is reported as an
    ''' unknown user, and nothing is added. Otherwise, the user and each of its active groups_users
    ''' rows with a non-empty external_id are appended with deleted_at set.
    ''' </summary>
    Private Sub DeleteUserAndGroups(ByRef lst As List(Of BaseData), ByRef drcUsers As DataRowCollection, ByRef conn As Data.Common.DbConnection, ByRef trans As Data.Common.DbTransaction, ByRef sErr As String)
        Dim ud As New UserData(drcUsers(0))
        If (ud.id = -1) Then
            RaiseLoggedEvent("User Delete Error - Unknown User data fetched: ", LOG_TYPE.ERROR)
            Return
        End If
        ud.deleted_at = Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert()
        lst.Add(ud)

        ' Now Select All the existing groups for the user and delete those as well
        Dim sql As String = "SELECT * FROM groups_users WHERE user_id ='" & ud.id & "' AND deleted_at IS NULL AND external_id IS NOT NULL AND external_id <> ''"
        Dim dr As DataRowCollection = g_dbConn.GetDataRowsBySQL(sql, conn, trans, sErr)
        If (dr IsNot Nothing) AndAlso (dr.Count > 0) Then
            For Each row As DataRow In dr
                Dim grpUser As New GroupUserData(row)
                grpUser.deleted_at = Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert()
                lst.Add(grpUser)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when name-based event search is off and a non-empty carrier id is given.
    ''' </summary>
    Private Function CheckIfUserSearchByCarrierId(carrierId As String) As Boolean
        If (m_bSearchUsersInEventsWithName = False AndAlso carrierId IsNot Nothing AndAlso Not String.IsNullOrEmpty(carrierId)) Then
            Return (True)
        Else
            Return (False)
        End If
    End Function

#End Region


#Region " Public Functions"

    ''' <summary>
    ''' Pushes local activities before pulling remote ones. The result reflects only the pull and
    ''' stays True when pulling is disabled.
    ''' </summary>
    Public Overrides Function UpdateActivities(sender As Object) As Boolean
        Dim bValue As Boolean = True
        RaiseLoggedEvent("Activity Update Begin:  " & Now.ToLongTimeString, LOG_TYPE.DEBUG)
        If m_bActivitiesToDM Then SendXPressEntryActivitiesToDM(sender)
        If m_bActivitiesFromDM Then
            bValue = GetActivitiesFromDM(m_sLastDMActivity)
        End If
        RaiseLoggedEvent("Activity Update Finish:  " & Now.ToLongTimeString, LOG_TYPE.DEBUG)
        Return (bValue)
    End Function

    ''' <summary>
    ''' The window start is clamped twice. m_dtLastActivitySync is moved up to at most one day ago,
    ''' and the start is then limited to m_iMinNumHours back. For example, with a last sync 30 hours
    ''' ago and m_iMinNumHours = 4, the field becomes 24 hours ago and the request starts 4 hours
    ''' ago.
    ''' </summary>
    Public Function GetActivitiesFromDM(ByVal sLastUpdate As String) As Boolean
        Dim bRet As Boolean = True
        Dim conn As Data.Common.DbConnection = Nothing

        ' Both comparisons use DateTime.UtcNow, so m_dtLastActivitySync is treated as UTC.
        If (m_dtLastActivitySync < DateTime.UtcNow.AddDays(-1)) Then
            m_dtLastActivitySync = DateTime.UtcNow.AddDays(-1)
        End If
        Dim from As DateTime = m_dtLastActivitySync
        If from < DateTime.UtcNow.AddHours(-m_iMinNumHours) Then from = DateTime.UtcNow.AddHours(-m_iMinNumHours)
        Dim lstACtivitiesData As New List(Of BaseData)

        Try

            'Create our external connection to use
            conn = g_dbConn.CreateDbConnection("")
            ' One opened connection serves all the lookup queries and is released in Finally.
            conn.Open()

            'Get our available readers
            Dim dtReaders As DataTable = g_dbConn.GetDataTableBySQL(sSQLReadersXPE, conn, Nothing, "")

            ' Users are keyed by their stored external_id, so the activity mapper can look them up
            ' directly. A later duplicate key overwrites an earlier one, and a NULL id makes CInt
            ' throw, which ends the whole run in the Catch.
            Dim hshUsers As New Hashtable
            Dim sqlNedUsers As String = "Select external_id, id, last_name, first_name FROM users WHERE external_id Is Not NULL AND external_id <> ''"
            Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sqlNedUsers, conn, Nothing, "")
            If (dt IsNot Nothing) AndAlso (dt.Rows.Count > 0) Then
                For Each dr As DataRow In dt.Rows
                    Dim userData As UserData
                    userData = New UserData()
                    userData.id = CInt(dr("id"))
                    userData.first_name = dr("first_name").ToString
                    userData.last_name = dr("last_name").ToString
                    userData.external_id = dr("external_id").ToString
                    hshUsers(dr("external_id")) = userData
                Next
            End If


            Dim hshBadges As Hashtable = New Hashtable
            ' Unlike the users query, this one also keeps badges whose external_id is an empty
            ' string.
            Dim sqlNedBadges As String = "Select external_id, id, badge_no FROM badges WHERE external_id Is Not NULL "
            dt = g_dbConn.GetDataTableBySQL(sqlNedBadges, conn, Nothing, "")
            If (dt IsNot Nothing) AndAlso (dt.Rows.Count > 0) Then
                For Each dr As DataRow In dt.Rows
                    Dim badgeData As BadgeData
                    badgeData = New BadgeData()
                    badgeData.id = CInt(dr("id"))
                    badgeData.badge_no = dr("badge_no").ToString
                    badgeData.external_id = dr("external_id").ToString
                    hshBadges(dr("external_id")) = badgeData
                Next
            End If

            ' Loop through each site and pulling activities
            Dim sFrom As String = from.ToString(ISO_DATE_STRING)

            Dim soapRequest As String = getSoapRequestXml("EventSearchInfo", "EventSearch", "FromDateTime", sFrom, -1, 1000)
            Dim s As String = callSoapRequest(soapRequest, "")

            ' A Nothing response leaves bRet True and produces no activities.
            If (s IsNot Nothing) Then
                bRet = True
                Dim d As XmlDocument = New XmlDocument()
                d.LoadXml(s)
                Dim nsManager As XmlNamespaceManager = New XmlNamespaceManager(d.NameTable)
                nsManager.AddNamespace("soap", "http://schemas.xmlsoap.org/soap/envelope/")
                nsManager.AddNamespace("aeosws", "http://www.nedap.com/aeosws/schema")

                ' A response without EventList leaves node as Nothing, so ChildNodes throws and
                ' the Catch returns False.
                Dim node As XmlNode = d.SelectSingleNode("//aeosws:EventList", nsManager)
                For Each snode As XmlNode In node.ChildNodes
                    Dim ad As BadgeActivityData = NedapMapActivity(snode, nsManager, dtReaders, hshUsers, hshBadges)
                    If ad IsNot Nothing Then
                        lstACtivitiesData.Add(ad)
                    End If
                Next
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Error In Nedap UpdateActivities:" & ex.Message, LOG_TYPE.ERROR)
        Finally
            ' Only a connection that is not already Closed is closed and disposed here.
            If (conn IsNot Nothing) Then
                If conn.State <> ConnectionState.Closed Then
                    conn.Close()
                    conn.Dispose()
                End If
                conn = Nothing
            End If
        End Try

        'Send our data to our manager
        If lstACtivitiesData.Count > 0 Then RaiseActivitiesAdded(lstACtivitiesData)

        RaiseLoggedEvent("Activity Update Finish: " & Now.ToLongTimeString, LOG_TYPE.DEBUG)
        Return (bRet)
    End Function

#End Region



End Class
