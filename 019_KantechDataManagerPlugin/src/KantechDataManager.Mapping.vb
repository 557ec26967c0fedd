' Converts records read from the access-control source into the base data manager's model objects:
' readers, groups, users, pictures, badges, group memberships and activity or occupancy entries.
' The input arrives as XML elements, hashtables of named columns, or activity DataRows. Several
' mappers resolve local ids through g_dbConn.GetIDFromField by prefixing the source id with
' GetExternalIDPrefix(), so users, readers and groups must already be stored before the badges,
' memberships and activities that point at them are mapped. Shared settings read here are
' m_lsSiteIDs, m_htCustomFields, m_bActivitiesFromDM and m_bPullOccupancy. A mapper that cannot
' resolve its input returns Nothing, or an empty list, instead of throwing.
Imports System.Data.Common
Imports DataManagerBase.cBaseDataManager
Imports System.Net.NetworkInformation
Imports System.Collections.Concurrent
Imports Ralvaria.Models
Imports DataManagerBase
Imports Ralvaria.Utilities
Imports Advantage.Data.Provider
Imports System.Web

Partial Public Class KantechDataManager
    Inherits cBaseDataManager


#Region "Mapping Functions"
    ''' <summary>
    ''' Builds a ReaderData from a door element and returns Nothing when the element has no DoorID
    ''' or when its SiteId fails the site filter.
    ''' </summary>
    Private Function KantechMapReader(xEl As XElement) As ReaderData
        Dim rtn As ReaderData = Nothing
        Dim door_id As String = xEl...<DoorID>.Value
        If door_id Is Nothing Then Return Nothing

        'companies are not mapped for this plugin. All controlled devices will be doors from the devices table
        'also, gateways, controllers and door groups will not be mapped, and will listed as companies

        Dim siteid As String = xEl...<SiteId>.Value

        ' An empty m_lsSiteIDs means no filtering, so every door with a DoorID is mapped.
        If m_lsSiteIDs.Contains(siteid) OrElse m_lsSiteIDs.Count = 0 Then
            rtn = New ReaderData

            'We save the reader type in the external data 2 field for use in the language string when an access is granted or denied
            Dim readerType As String = xEl...<AccessType>.Value
            ' SiteId, ControllerId and GatewayId are converted implicitly to Integer, so a
            ' non-numeric value in any of them makes this conversion throw.
            Dim iSiteID As Integer = xEl...<SiteId>.Value
            Dim iControllerID As Integer = xEl...<ControllerId>.Value
            Dim iGatewayId As Integer = xEl...<GatewayId>.Value
            rtn.external_id = xEl...<DoorID>.Value
            rtn.name = xEl...<PrimaryName>.Value
            Dim sExtData As String = ""
            ' Takes the text inside the last "(" and the first ")" after it as external data. For
            ' example, "Front Door (A12)" gives "A12". A name with no such pair leaves
            ' external_data empty.
            If rtn.name.LastIndexOf("(") > -1 AndAlso rtn.name.IndexOf(")", rtn.name.LastIndexOf("(")) > -1 Then
                sExtData = rtn.name.Substring(rtn.name.LastIndexOf("(") + 1)
                sExtData = sExtData.Substring(0, sExtData.IndexOf(")"))
            End If
            rtn.external_data = sExtData
            ' Packs type, gateway, site and controller into one colon-separated value. For
            ' example, AccessType "Door", gateway 1, site 2 and controller 3 give "Door:1:2:3".
            rtn.external_data_2 = readerType & ":" & iGatewayId & ":" & iSiteID & ":" & iControllerID
        End If
        Return rtn
    End Function
    ''' <summary>
    ''' Lists the key columns of an activity row, one "Name: value" per line, for use in log
    ''' messages. If any lookup fails, for example because a column is absent, the catch replaces
    ''' the text with a short failure message, so the caller always gets a string.
    ''' </summary>
    Private Function GetDataFromActivityRow(dr As DataRow) As String
        'Description: Return data from the activity record for error logging
        'Parameters: Activity as datarow
        'Returns: string
        'Date: 27 Feb 2025

        Dim sData As String = ""
        Try
            sData = "PkSequence: " & NullToString(dr("PkSequence"), "") & vbNewLine
            sData &= "PkServer: " & NullToString(dr("PkServer"), "") & vbNewLine
            sData &= "ServerDateTime: " & NullToString(dr("ServerDateTime"), "") & vbNewLine
            sData &= "NTM: " & NullToString(dr("NTM"), "") & vbNewLine
            sData &= "GSI: " & NullToString(dr("GSI"), "") & vbNewLine
            sData &= "Site: " & NullToString(dr("Site"), "") & vbNewLine
            sData &= "FKObjectMessage: " & NullToString(dr("FKObjectMessage"), "") & vbNewLine
            sData &= "BinaryData: " & NullToString(dr("BinaryData"), "") & vbNewLine
            sData &= "Data1Object: " & NullToString(dr("Data1Object"), "") & vbNewLine
            sData &= "FkData1: " & NullToString(dr("FkData1"), "") & vbNewLine
            sData &= "Data2Object: " & NullToString(dr("Data2Object"), "") & vbNewLine
            sData &= "FkData2: " & NullToString(dr("FkData2"), "") & vbNewLine
            sData &= "Data3Object: " & NullToString(dr("Data3Object"), "") & vbNewLine
            sData &= "FkData3: " & NullToString(dr("FkData3"), "")
        Catch ex As Exception
            sData = "failed to parse activity row: " & ex.Message
        End Try

        Return sData
    End Function
    ''' <summary>
    ''' Turns one activity row into a BadgeActivityData when m_bActivitiesFromDM is set, or else
    ''' into a UserLastZoneData when m_bPullOccupancy is set. It raises the ByRef dtLatestActivity
    ''' to the newest row time mapped. It returns Nothing when the user or zone is unmapped, or when
    ''' neither flag is set.
    ''' </summary>
    Private Function KantechMapActivities(dr As DataRow,
                                          conn As DbConnection,
                                          htZoneMapping As Hashtable,
                                          ByRef dtLatestActivity As Date) As BaseData

        Dim sSQL As String = ""
        Dim rtn As BaseData = Nothing
        Dim iUserExternal As Integer = -1
        Dim iZoneExternal As Integer = -1
        ' Data1Object and Data2Object are type codes for FkData1 and FkData2: code 5 routes the
        ' key to the user id and code 12 routes it to the zone id. Data2 is checked second, so
        ' when both slots carry the same code, the Data2 key wins. When no slot matches, the id
        ' stays -1.
        If NullToInteger(dr("Data1Object"), -1) = 5 Then
            iUserExternal = NullToInteger(dr("FkData1"), -1)
        ElseIf NullToInteger(dr("Data1Object"), -1) = 12 Then
            iZoneExternal = NullToInteger(dr("FkData1"), -1)
        End If
        If NullToInteger(dr("Data2Object"), -1) = 5 Then
            iUserExternal = NullToInteger(dr("FkData2"), -1)
        ElseIf NullToInteger(dr("Data2Object"), -1) = 12 Then
            iZoneExternal = NullToInteger(dr("FkData2"), -1)
        End If

        ' The user is looked up by the prefixed source id, e.g. GetExternalIDPrefix() & 42. A
        ' result below 1, which also covers the -1 default, is treated as not mapped: the row
        ' details are logged and the row is skipped.
        Dim iUserID As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix() & iUserExternal, "users", "external_id" _
                                                           , 1, False, conn, Nothing, False)
        If iUserID < 1 Then
            RaiseLoggedEvent("User Not mapped for Activity record. Activity data: " & GetDataFromActivityRow(dr), 1)
            Return Nothing
        End If

        ' htZoneMapping is looked up with the Integer source zone id and yields the local zone id.
        ' A zone that is missing, including the -1 default, is logged together with the row and
        ' dropped.
        If Not htZoneMapping.ContainsKey(iZoneExternal) Then
            RaiseLoggedEvent("Reader Not mapped for Activity Record. Activity Data: " & GetDataFromActivityRow(dr) & vbNewLine & vbNewLine & "Reader External: " & iZoneExternal, 1)
            Return rtn
        End If
        Dim dtTime As Date = NullToDate(dr("DateTime"))

        Dim iZoneID As Integer = htZoneMapping(iZoneExternal)

        ' The reader id is resolved separately from the zone id, and its result is not checked
        ' here, unlike the user lookup.
        Dim iReaderID As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix() & iZoneExternal, "readers", "external_id" _
                                                           , 1, False, conn, Nothing, False)

        If m_bActivitiesFromDM Then
            Dim sUserName As String = ""
            Dim iBadgeID As Integer = -1
            Dim sBadgeNo As String = ""

            Dim sgetUser As String = ""
            ' Name concatenation and single-row syntax differ by provider: SqlClient uses + and
            ' TOP 1, while the others use || and LIMIT 1. A user with no badges gets null subquery
            ' columns, which map to an empty badge number and badge id -1.
            If g_dbConn.ConnectionType = "System.Data.SqlClient" Then
                sgetUser = "SELECT u.first_name + ' ' + u.last_name as name, (SELECT TOP 1 badge_no FROM badges WHERE user_id = u.id) as badge_no, (SELECT TOP 1 id FROM badges WHERE user_id = u.id) as badge_id FROM users u " _
                        & "WHERE id=" & iUserID
            Else
                sgetUser = "SELECT u.first_name || ' ' || u.last_name as name, (SELECT badge_no FROM badges WHERE user_id = u.id LIMIT 1) as badge_no, (SELECT id FROM badges WHERE user_id = u.id LIMIT 1) as badge_id FROM users u " _
                        & "WHERE id=" & iUserID
            End If
            Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sgetUser, conn, Nothing, sSQL)
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then

                sUserName = NullToString(dt.Rows(0)("name"), "")
                sBadgeNo = NullToString(dt.Rows(0)("badge_no"), "")
                iBadgeID = NullToInteger(dt.Rows(0)("badge_id"), -1)
            End If

            Dim ba As New BadgeActivityData
            ba.user_id = iUserID
            ba.badge_id = iBadgeID
            ba.badge_no = sBadgeNo
            ba.user_name = sUserName
            ba.zone_end_id = iZoneID
            ba.reader_id = iReaderID
            ba.external_id = NullToInteger(dr("PkSequence"), -1)
            ' Every activity mapped by this path is recorded as a granted entry.
            ba.entry_granted = True
            ' The stored timestamp is converted to UTC, while dtLatestActivity is compared against
            ' and set from the row's unconverted time.
            ba.timestamp = dtTime.ToUniversalTime
            rtn = ba
            If dtTime > dtLatestActivity Then dtLatestActivity = dtTime

        ElseIf m_bPullOccupancy Then
            ' In occupancy mode the user is referenced by the prefixed external id rather than the
            ' local id. The event time sets both the current-zone and the last-seen timestamps.
            Dim ul As New UserLastZoneData
            ul.external_id = GetExternalIDPrefix() & iUserExternal
            ul.current_zone_id = iZoneID
            ul.current_zone_timestamp = dtTime.ToUniversalTime
            ul.last_seen_timestamp = dtTime.ToUniversalTime
            rtn = ul

            If dtTime > dtLatestActivity Then dtLatestActivity = dtTime
        End If
        Return rtn
    End Function

    ''' <summary>
    ''' Maps an element's ID and Description to a GroupData, and returns Nothing when there is no
    ''' ID.
    ''' </summary>
    Private Function KantechMapGroups(xEl As XElement) As GroupData
        Dim rtn As GroupData = Nothing
        Dim group_id As String = xEl...<ID>.Value

        If group_id Is Nothing Then Return Nothing
        rtn = New GroupData
        rtn.external_id = xEl...<ID>.Value
        rtn.name = xEl...<Description>.Value

        Return rtn
    End Function
    ''' <summary>
    ''' Splits USERNAME on spaces. The last token becomes last_name and the others, rejoined with
    ''' spaces, become first_name. For example, "Mary Ann Smith" gives "Mary Ann" and "Smith". Split
    ''' always yields at least one item, so a one-word name sets only last_name.
    ''' </summary>
    Private Function KantechMapUsers(ht As Hashtable) As UserData
        Dim rtn As New UserData

        Dim sUserNameSplit As String() = ht("USERNAME").ToString().Split(" ")
        Dim i As Integer = sUserNameSplit.Length

        If i = 1 Then
            rtn.last_name = sUserNameSplit(0)
        ElseIf i > 1 Then
            rtn.last_name = sUserNameSplit(sUserNameSplit.Length - 1)

            Dim sFirst As String = ""
            For j As Integer = 0 To sUserNameSplit.Length - 2
                sFirst = sFirst & sUserNameSplit(j) & " "
            Next

            rtn.first_name = sFirst.Trim()
        End If

        ' PKDATA becomes the external id as an Integer, or -1 when null. CARDNUMBER is kept
        ' unchanged as external_data.
        rtn.external_id = NullToInteger(ht("PKDATA"), -1)
        rtn.external_data = NullToString(ht("CARDNUMBER"), "")

        KantechMapUserUDFs(rtn, ht)

        Return rtn
    End Function
    ''' <summary>
    ''' Fills User.htCustomFields and named UserData properties from m_htCustomFields, which maps a
    ''' field key to a target. When ht is given, values are read from it; otherwise they come from
    ''' the descendants of xEl.
    ''' </summary>
    Private Sub KantechMapUserUDFs(ByRef User As UserData, Optional ht As Hashtable = Nothing, Optional xEl As XElement = Nothing)
        Dim dicUDFs As New Hashtable

        Dim sCustomField As String = ""
        Try
            If m_htCustomFields IsNot Nothing AndAlso m_htCustomFields.Count > 0 Then
                For Each key As String In m_htCustomFields.Keys


                    sCustomField = key
                    Dim badgeDataCol As String = m_htCustomFields(key)
                    If String.IsNullOrEmpty(key) OrElse String.IsNullOrEmpty(badgeDataCol) Then
                        Continue For
                    End If
                    Dim sValue As String = ""
                    Dim sCardInfoColumn As String = "CardInfo"

                    ' The id between the last "(" and the closing ")" in the field key picks the
                    ' source column, e.g. "Department (3)" reads CardInfo3. A key without "(" reads
                    ' CardInfo.
                    Dim idx As Integer = key.LastIndexOf("(")
                    If idx > -1 Then sCardInfoColumn = sCardInfoColumn & key.Substring(idx + 1).TrimEnd(")"c)

                    If ht IsNot Nothing Then
                        If ht(sCardInfoColumn) IsNot Nothing Then sValue = ht(sCardInfoColumn).ToString
                    ElseIf xEl IsNot Nothing Then
                        sValue = xEl.Descendants(sCardInfoColumn).Value
                    End If

                    ' A target containing "(UDF" stores the value in dicUDFs under the number
                    ' ParseUDFText returns, and skips it if that number is not an integer. Any
                    ' other target writes to the UserData property of that name through
                    ' SetUserCustomField. Empty values are skipped in both cases.
                    If badgeDataCol.Contains("(UDF") Then
                        Dim udfIndex As String = ParseUDFText(badgeDataCol)
                        If Not String.IsNullOrEmpty(udfIndex) AndAlso Not String.IsNullOrEmpty(sValue) Then
                            Dim i As Integer = -1
                            If Integer.TryParse(udfIndex, i) Then
                                dicUDFs(i) = sValue
                            End If
                        End If
                    ElseIf Not String.IsNullOrEmpty(sValue) Then
                        SetUserCustomField(GetType(UserData), User, badgeDataCol, sValue)
                    End If
                Next
            End If
        Catch ex As Exception
            ' The try wraps the whole loop, so one failure stops the remaining fields. The failure
            ' is only logged.
            RaiseLoggedEvent("Failed to set Custom field for user: " & User.external_id & ". " & sCustomField & " field may not exist. Please Check AMAG database view columns to verify that field exists", 1)
        End Try

        ' Assigned after the try, so htCustomFields is always replaced, even after a failure or
        ' when no fields are configured; in those cases it holds only the UDFs gathered so far, or
        ' none.
        User.htCustomFields = dicUDFs
    End Sub
    ''' <summary>
    ''' Uses the same name splitting as KantechMapUsers, but reads the UserName element, takes the
    ''' external id from the caller and uses CardNumbers as external_data. Custom fields are read
    ''' from the element's CardInfo descendants.
    ''' </summary>
    Private Function KantechMapSingleUser(xEl As XElement, iExternalID As Integer) As UserData

        Dim rtn As New UserData

        Dim sUserNameSplit As String() = xEl...<UserName>.Value.ToString().Split(" ")
        Dim i As Integer = sUserNameSplit.Length

        If i = 1 Then
            rtn.last_name = sUserNameSplit(0)
        ElseIf i > 1 Then
            rtn.last_name = sUserNameSplit(sUserNameSplit.Length - 1)

            Dim sFirst As String = ""
            For j As Integer = 0 To sUserNameSplit.Length - 2
                sFirst = sFirst & sUserNameSplit(j) & " "
            Next

            rtn.first_name = sFirst.Trim()
        End If

        rtn.external_id = iExternalID
        rtn.external_data = xEl...<CardNumbers>.Value

        KantechMapUserUDFs(rtn, , xEl)

        Return rtn
    End Function
    ''' <summary>
    ''' ImageBuffer carries the picture as Base64. A missing element gives Nothing, and text that is
    ''' not valid Base64 makes FromBase64String throw. The user's external id fills both external_id
    ''' and employee_no.
    ''' </summary>
    Private Function KantechMapPicture(xEl As XElement, iExternalUser As Integer) As PictureData
        Dim rtn As PictureData = Nothing

        If xEl...<ImageBuffer>.Value Is Nothing Then Return Nothing
        rtn = New PictureData
        Dim imageData As Byte() = Convert.FromBase64String(xEl...<ImageBuffer>.Value)
        rtn.external_id = iExternalUser
        rtn.picture = imageData
        rtn.employee_no = iExternalUser

        Return rtn
    End Function
    ''' <summary>
    ''' Returns Nothing unless PKDATA resolves to a stored user, so the user must be mapped and
    ''' saved before their badges are.
    ''' </summary>
    Private Function KantechMapBadge(ht As Hashtable, conn As DbConnection) As BadgeData

        Dim rtn As BadgeData = Nothing

        Dim iUserID As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix() & NullToInteger(ht("PKDATA"), -1), "users", "external_id", 1, False, conn, Nothing, False)

        If iUserID <= 0 Then Return Nothing
        rtn = New BadgeData
        Dim sCardNumber = ht("CARDNUMBER").ToString()
        rtn.user_id = iUserID
        rtn.external_id = ht("PKDATA") & "_" & NullToString(ht("CARDNUMBER"), "")
        ' CARDNUMBER is read as "facility:number", with the split at the first colon and leading
        ' zeros removed from both parts. For example, "012:00345" gives facility "12" and badge
        ' "345". Without a colon, IndexOf returns -1, so the whole text becomes the badge number
        ' and the facility code is empty. An all-zero part becomes empty.
        Dim sBadgeNo As String = sCardNumber.Substring(sCardNumber.IndexOf(":") + 1)
        While sBadgeNo.StartsWith("0")
            sBadgeNo = sBadgeNo.TrimStart("0")
        End While
        Dim sFacilityCode As String = If(sCardNumber.Contains(":"), sCardNumber.Substring(0, sCardNumber.IndexOf(":")), "")
        While sFacilityCode.StartsWith("0")
            sFacilityCode = sFacilityCode.TrimStart("0")
        End While
        rtn.badge_no = sBadgeNo
        rtn.facility_code = sFacilityCode

        ' CARDSTATE values 0 through 5 set a readable reason, with 0 meaning valid. Any other
        ' value, including null read as -1, leaves invalid untouched.
        Select Case NullToInteger(ht("CARDSTATE"), -1)
            Case 0
                rtn.invalid = ""
            Case 1
                rtn.invalid = "Invalid"
            Case 2
                rtn.invalid = "Stolen Or Lost"
            Case 3
                rtn.invalid = "Pending or Post Dated"
            Case 4
                rtn.invalid = "Expired"
            Case 5
                rtn.invalid = "To Be Activated"
        End Select

        Return rtn
    End Function

    ''' <summary>
    ''' Creates one BadgeData for each non-empty CardNumber1 to CardNumber5 descendant. A null
    ''' element or a missing CardNumbers gives an empty list. Split returns at least one item, so
    ''' the count check passes whenever CardNumbers exists.
    ''' </summary>
    Private Function KantechMapBadgePartial(xEl As XElement, iUserID As Integer) As List(Of BadgeData)
        Dim rtn As New List(Of BadgeData)
        Dim iNumberOfCards As Integer
        If xEl Is Nothing OrElse xEl...<CardNumbers>.Value Is Nothing Then Return rtn
        iNumberOfCards = xEl...<CardNumbers>.Value.Split(",").Count
        Dim sInvalid As String = ""

        If Not xEl...<CardState>.Value Is Nothing Then sInvalid = xEl...<CardState>.Value
        ' The user-level CardState is compared with CARD_STATE names. StolenLost and
        ' Pending_Or_Post_Dated are compared with underscores removed, while To_Be_Activated is
        ' compared as written. A match sets a "USER STATE" reason that applies to every badge of
        ' this user. An unmatched value is kept as the reason text itself.
        Select Case sInvalid
            Case KantechDataManager.CARD_STATE.Valid.ToString
                sInvalid = ""
            Case KantechDataManager.CARD_STATE.Invalid.ToString
                sInvalid = "USER STATE Invalid"
            Case KantechDataManager.CARD_STATE.StolenLost.ToString.Replace("_", "")
                sInvalid = "USER STATE Stolen Or Lost"
            Case KantechDataManager.CARD_STATE.Pending_Or_Post_Dated.ToString.Replace("_", "")
                sInvalid = "USER STATE Pending or Post Dated"
            Case KantechDataManager.CARD_STATE.Expired.ToString
                sInvalid = "USER STATE Expired"
            Case KantechDataManager.CARD_STATE.To_Be_Activated.ToString
                sInvalid = "USER STATE To Be Activated"
        End Select
        If iNumberOfCards > 0 Then
            For i As Integer = 1 To 5
                Dim sBadgeNumber As String = NullToString(xEl.Descendants("CardNumber" & i).Value, "")
                If Not String.IsNullOrEmpty(sBadgeNumber) Then
                    Dim br As New BadgeData
                    br.user_id = iUserID
                    ' Joins the element's direct ID child to the raw card text, so ID 7 with
                    ' "12:345" gives "7_12:345".
                    br.external_id = xEl.<ID>.Value & "_" & sBadgeNumber

                    Dim sBadgeNo As String = ""
                    Dim sFacilityCode As String = ""

                    ' Uses the same split as KantechMapBadge, except that a number without a colon
                    ' explicitly leaves the facility code empty.
                    If sBadgeNumber.Contains(":") Then
                        sBadgeNo = sBadgeNumber.Substring(sBadgeNumber.IndexOf(":") + 1)
                        sFacilityCode = sBadgeNumber.Substring(0, sBadgeNumber.IndexOf(":"))
                    Else
                        sBadgeNo = sBadgeNumber
                    End If

                    While sBadgeNo.StartsWith("0")
                        sBadgeNo = sBadgeNo.TrimStart("0")
                    End While
                    While sFacilityCode.StartsWith("0")
                        sFacilityCode = sFacilityCode.TrimStart("0")
                    End While
                    br.badge_no = sBadgeNo
                    br.facility_code = sFacilityCode
                    ' A user-level reason takes precedence. Otherwise, when UsingEndDateN is true,
                    ' an EndDateN that is already past and later than 1 Jan 1980 marks the badge
                    ' Expired. Dates on or before 1 Jan 1980 are ignored.
                    If sInvalid <> "" Then
                        br.invalid = sInvalid
                    ElseIf CBool(xEl.Descendants("UsingEndDate" & i).Value) Then
                        Dim EndDate As Date = NullToDate(xEl.Descendants("EndDate" & i).Value)
                        If Date.Now > EndDate And EndDate > New Date(1980, 1, 1) Then
                            br.invalid = "Expired"
                        End If
                    End If
                    ' Only a badge still valid after those checks takes its own CardStateN. A
                    ' value that matches no CARD_STATE name leaves the badge valid.
                    If br.invalid = "" Then
                        Dim sInvalidPerBadge As String = NullToString(xEl.Descendants("CardState" & i).Value, "")

                        Select Case sInvalidPerBadge
                            Case KantechDataManager.CARD_STATE.Valid.ToString
                                br.invalid = ""
                            Case KantechDataManager.CARD_STATE.Invalid.ToString
                                br.invalid = "Invalid"
                            Case KantechDataManager.CARD_STATE.StolenLost.ToString.Replace("_", "")
                                br.invalid = "Stolen Or Lost"
                            Case KantechDataManager.CARD_STATE.Pending_Or_Post_Dated.ToString.Replace("_", "")
                                br.invalid = "Pending or Post Dated"
                            Case KantechDataManager.CARD_STATE.Expired.ToString
                                br.invalid = "Expired"
                            Case KantechDataManager.CARD_STATE.To_Be_Activated.ToString
                                br.invalid = "To Be Activated"
                        End Select
                    End If
                    rtn.Add(br)

                End If
            Next
        End If
        Return rtn
    End Function
    ''' <summary>
    ''' Links the user to the group named by AccessLevelID. A null element, or a missing or empty
    ''' AccessLevelID, gives Nothing. The link's external id is the local user id and group id
    ''' joined by "_", e.g. "15_3". group_id is used exactly as the lookup returns it.
    ''' </summary>
    Private Function KantechMapGroupsUsers(xEl As XElement, iUserID As Integer, conn As DbConnection) As GroupUserData
        Dim rtn As GroupUserData = Nothing

        If xEl Is Nothing OrElse xEl...<AccessLevelID>.Value = "" Then Return Nothing
        rtn = New GroupUserData

        Dim iGroupExternalID As Integer = xEl...<AccessLevelID>.Value
        rtn.group_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & iGroupExternalID, "groups", "external_id", 1, False, conn, Nothing, False)

        rtn.user_id = iUserID
        rtn.external_id = iUserID & "_" & rtn.group_id
        Return rtn
    End Function

#End Region


End Class
