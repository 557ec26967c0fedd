' Two members of a partial manager class that push data from the local database into OnGuard.
' CreateOnGuardVisitorFromActivity reads visitor details from the query-style text of a badge
' activity. It finds or creates an Lnl_Visitor over WMI, writes the resulting OnGuard id back to
' the local users row and attaches the activity photo. It then either signs a visit in against a
' configured host, or copies the activity's badge onto the visitor and republishes it.
' AddReaderActivity resolves door and reader rows locally and sends login and logout events
' through SendIncomingEvent. Both methods log failures through RaiseLoggedEvent instead of
' throwing; with Option Strict off, WMI property values are compared and assigned through
' late-bound conversions.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports System.Net.Http
Imports Newtonsoft.Json
Imports Ralvaria.Models
Imports System.Data.Common

Imports System.Linq

Imports System.Management

Partial Public Class OnGuardDataManager

    Inherits DataManagerBase.cBaseDataManager

    ''' <summary>
    ''' Works only when badge_no is set and the activity text holds both a first and a last name.
    ''' Every field comes from ParseURL over obj.full_text, so a missing key gives an empty value,
    ''' not an error.
    ''' </summary>
    Private Sub CreateOnGuardVisitorFromActivity(ByVal obj As BadgeActivityData)

        Dim sFirstName As String = ParseURL(obj.full_text, "visit_first_name")
        Dim sLastName As String = ParseURL(obj.full_text, "visit_last_name")
        Dim nOccupancy As Integer = 1
        Dim sDest As String = ParseURL(obj.full_text, "destination")
        Dim sCompany As String = ParseURL(obj.full_text, "visit_company_name")
        Dim sIDNumber As String = ParseURL(obj.full_text, "visit_id_number")
        Dim bIsVisitor As Boolean = False
        Dim bIsNewVisitor As Boolean = True

        If (String.IsNullOrEmpty(obj.badge_no)) Then
            RaiseLoggedEvent("Error in badge for external_id. External_id is blank", LOG_TYPE.ERROR)
            Exit Sub
        End If

        ' A missing or non-numeric occupancy becomes 1, and the check further down also raises
        ' zero or negative values to 1.
        If (Integer.TryParse(ParseURL(obj.full_text, "occupancy"), nOccupancy) = False) Then
            nOccupancy = 1
        End If

        ' With either name empty, bIsVisitor stays False and the method ends without touching
        ' OnGuard or logging anything.
        If (String.IsNullOrEmpty(sFirstName) = False AndAlso String.IsNullOrEmpty(sLastName) = False) Then
            bIsNewVisitor = True
            bIsVisitor = True
        End If
        Dim sVisitorUserID = ParseURL(obj.full_text, "visit_user_id")
        Dim visitorUserID As Integer = -1
        If Not Integer.TryParse(sVisitorUserID, visitorUserID) Then
            visitorUserID = -1
        End If
        ' An existing visitor is reused only when visit_user_id names the same local user as the
        ' activity; for example, visit_user_id=12 with user_id 12 looks up the stored visitor,
        ' while 13 creates a new one.
        If (visitorUserID <> -1) Then
            If (visitorUserID = obj.user_id) Then
                bIsNewVisitor = False

            End If
        End If

        If (nOccupancy <= 0) Then
            nOccupancy = 1
        End If
        If bIsVisitor Then

            Dim sErr As String = ""
            Try
                RaiseLoggedEvent("ES: Found a Visitor for an Activity" + vbCrLf + "First: " + sFirstName + vbCrLf + "Last: " + sLastName + vbCrLf + "Dest: " + sDest + vbCrLf + "Company: " + sCompany + vbCrLf + "ID #: " + sIDNumber + vbCrLf + "User ID #: " + sVisitorUserID + vbCrLf, LOG_TYPE.INFORMATION)
                ' The scope filled here is shared by every WMI class, search and method call
                ' below.
                Dim adminScope As ManagementScope = TestScopeConnect(sErr)

                Dim lnlvisitorPath As New ManagementPath("Lnl_Visitor")
                Dim options As New ObjectGetOptions()

                Dim lnlvisitorClass As New ManagementClass(adminScope, lnlvisitorPath, options)

                Dim lnlvisitorInstance As ManagementObject
                Dim lnlVisitorId As Integer = -1
                Dim bNotFound As Boolean = False

                lnlvisitorInstance = Nothing
                If (bIsNewVisitor = True) Then
                    lnlvisitorInstance = lnlvisitorClass.CreateInstance()
                Else
                    ' The local users.external_id holds the OnGuard visitor id behind the DM
                    ' prefix; once the prefix is stripped, the rest must parse as an integer.
                    Dim sVisitorExternalID As String = g_dbConn.GetFieldFromID(visitorUserID, "users", "external_id", "", Nothing, Nothing, "id", "", True)
                    If (String.IsNullOrEmpty(sVisitorExternalID) = False) Then
                        sVisitorExternalID = RemoveDMPrefix(sVisitorExternalID)
                        If Not (Integer.TryParse(sVisitorExternalID, lnlVisitorId)) Then
                            lnlVisitorId = -1
                        End If
                    End If
                    ' Without a numeric id the method stops before any OnGuard write.
                    If (lnlVisitorId = -1) Then
                        RaiseLoggedEvent("Error finding visitor with external_id: " + sVisitorExternalID + " and user_id " & obj.user_id, LOG_TYPE.ERROR)
                        Exit Sub
                    End If
                    Try
                        Dim searcher As New ManagementObjectSearcher(adminScope, New ObjectQuery("SELECT * FROM Lnl_Visitor where id=" & lnlVisitorId))
                        Dim manageObjColl As ManagementObjectCollection = searcher.Get
                        ' Only a single match is accepted; zero or several matches leave the
                        ' instance Nothing.
                        If (manageObjColl.Count = 1) Then
                            For Each manageObj As ManagementObject In manageObjColl
                                lnlvisitorInstance = manageObj
                                Exit For
                            Next
                        End If
                        ' bNotFound means the stored visitor differs from the activity, so that
                        ' record is overwritten below rather than replaced. If no single match was
                        ' found, indexing Nothing throws, and the catch leads to a new instance.
                        bNotFound = lnlvisitorInstance("FIRSTNAME") <> sFirstName OrElse lnlvisitorInstance("LASTNAME") <> sLastName

                        ' The ID-number and company fields are compared only when their configured
                        ' field names are set.
                        If (bNotFound = False AndAlso String.IsNullOrEmpty(m_sVisitorIDField) = False) Then
                            bNotFound = lnlvisitorInstance(m_sVisitorIDField) <> sIDNumber
                        End If

                        If (bNotFound = False AndAlso String.IsNullOrEmpty(m_sVisitCompanyField) = False) Then
                            bNotFound = lnlvisitorInstance(m_sVisitCompanyField) <> sCompany
                        End If


                    Catch ex As Exception
                        lnlvisitorInstance = Nothing

                    End Try
                    ' A failed lookup falls back to a fresh visitor, which then also goes through
                    ' the insert, id write-back and photo steps.
                    If (lnlvisitorInstance Is Nothing) Then
                        lnlvisitorInstance = lnlvisitorClass.CreateInstance()
                        bIsNewVisitor = True
                    End If
                End If
                Dim allBadges As List(Of BaseData) = New List(Of BaseData)

                RaiseLoggedEvent("ES: Visitor Instance Created", LOG_TYPE.INFORMATION)

                RaiseLoggedEvent("ES: Visitor Instance Info:" + vbCrLf + PrintManagementObject(lnlvisitorInstance), LOG_TYPE.INFORMATION)
                Dim uOut As System.Management.ManagementPath = Nothing
                ' Put runs for new visitors and for changed existing ones; an unchanged match
                ' skips the write and leaves uOut as Nothing.
                If (bIsNewVisitor = True OrElse bNotFound) Then

                    lnlvisitorInstance("FIRSTNAME") = sFirstName
                    lnlvisitorInstance("LASTNAME") = sLastName

                    ' SSNO is built from the local user id, so user 57 gives XV57.
                    lnlvisitorInstance("SSNO") = "XV" & obj.user_id
                    If (String.IsNullOrEmpty(m_sVisitorIDField) = False) Then
                        lnlvisitorInstance(m_sVisitorIDField) = sIDNumber
                    End If
                    If (String.IsNullOrEmpty(m_sVisitCompanyField) = False) Then
                        lnlvisitorInstance(m_sVisitCompanyField) = sCompany
                    End If
                    RaiseLoggedEvent("ES: Visitor Filled" + vbCrLf + PrintManagementObject(lnlvisitorInstance), LOG_TYPE.INFORMATION)
                    uOut = lnlvisitorInstance.Put()
                End If

                ' This branch relies on the Put above having set uOut, because it reads the new
                ' PersonID from its path.
                If (bIsNewVisitor = True) Then
                    RaiseLoggedEvent("ES: Visitor Instance Put" + vbCrLf + PrintManagementObject(lnlvisitorInstance) + vbCrLf + vbCrLf + "Result path: " + uOut.Path, LOG_TYPE.INFORMATION)
                    Dim strOut As String = uOut.Path.ToString()
                    ' Extract PersonID from strOut (ex. 4000 from 'Lnl_Visitor.PersonID="4000"').  
                    If (Integer.TryParse(strOut.Substring(strOut.LastIndexOf("=") + 1).Replace("""", ""), lnlVisitorId) = False) Then
                        RaiseLoggedEvent("Error inserting visitor with id: " + uOut.Path, LOG_TYPE.ERROR)
                        Exit Sub
                    End If

                    ' The new OnGuard id is stored with the external id prefix, which is the form
                    ' the lookup above strips with RemoveDMPrefix when the same user is seen
                    ' again.
                    Dim nRows As Integer = g_dbConn.ExecuteNonQuery("UPDATE users set updated_at=NOW(), external_id='" & GetExternalIDPrefix() & lnlVisitorId & "' WHERE id=" & obj.user_id, sErr, Nothing, Nothing)
                    RaiseLoggedEvent("ES: Visitor Local Update Result " & nRows, LOG_TYPE.INFORMATION)
                    ' Only the first attachment of this activity (activity_type 1, lowest id)
                    ' becomes the visitor photo.
                    Dim sSQL As String = "SELECT * from activity_attachments where activity_attachments.activity_type=1 AND activity_attachments.activity_id = " & obj.id & " ORDER BY id ASC LIMIT 1"

                    Dim rows As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, Nothing, Nothing, "")
                    If Not (rows Is Nothing) AndAlso rows.Count > 0 Then
                        Dim newMediaPath As New ManagementPath("Lnl_MultimediaObject")
                        Dim lnlPhotoClass As New ManagementClass(adminScope, newMediaPath, Nothing)
                        Dim lnlPhotoinstance = lnlPhotoClass.CreateInstance()
                        Dim mediaData() As Byte = rows(0)("image")
                        lnlPhotoinstance("PersonID") = lnlVisitorId
                        lnlPhotoinstance("ObjectType") = 1
                        lnlPhotoinstance("DataType") = 0
                        lnlPhotoinstance("Data") = mediaData
                        Dim mediaPutOptions As New PutOptions()
                        ' With CreateOnly, Put fails instead of overwriting when the object
                        ' already exists, and the exception reaches the outer catch.
                        mediaPutOptions.Type = PutType.CreateOnly
                        lnlPhotoinstance.Put(mediaPutOptions)
                        RaiseLoggedEvent("ES: Image Creation", LOG_TYPE.INFORMATION)
                    End If

                End If
                ' With a host id configured, a visit is created and signed in using the activity's
                ' badge. Without one, the existing OnGuard badge is rebuilt under the visitor.
                If (String.IsNullOrEmpty(m_sVisitHostID) = False) Then

                    RaiseLoggedEvent("ES: Visitor Host Found.", LOG_TYPE.INFORMATION)

                    Dim visitPath As New ManagementPath("Lnl_Visit")
                    Dim optionsVisit As New ObjectGetOptions()
                    Dim lnlvisitClass As New ManagementClass(adminScope, visitPath, optionsVisit)
                    Dim lnlvisitInstance = lnlvisitClass.CreateInstance()

                    lnlvisitInstance("CARDHOLDERID") = NullToInteger(m_sVisitHostID, -1)
                    lnlvisitInstance("VISITORID") = lnlVisitorId

                    Dim outParams As ManagementBaseObject = Nothing
                    ' The visit must be stored before SignVisitIn is invoked on the instance.
                    Dim res As ManagementPath = lnlvisitInstance.Put()

                    ' Remove the visitor's badge in data manager
                    Dim nRows As Integer = g_dbConn.ExecuteNonQuery("UPDATE badges set deleted_at=NOW(), updated_at=NOW() WHERE id=" & obj.badge_id, sErr, Nothing, Nothing)

                    outParams = lnlvisitInstance.GetMethodParameters("SignVisitIn")
                    ' AssignedBadgeID receives badge_no, the same value the no-host branch uses as
                    ' the Lnl_Badge id.
                    outParams("AssignedBadgeID") = obj.badge_no

                    lnlvisitInstance.InvokeMethod("SignVisitIn", outParams, Nothing)
                Else 'No Visit Host, we should rewrite the badge
                    RaiseLoggedEvent("ES: Visitor Badge Removal and Creation Started.", LOG_TYPE.INFORMATION)

                    Dim lnlBadgeInstanceOld As ManagementObject = Nothing
                    ' badge_no is placed into the WQL text as the badge id.
                    Dim lnlBadgeSearcher As New ManagementObjectSearcher(adminScope, New ObjectQuery("SELECT * FROM Lnl_Badge where id=" & obj.badge_no))
                    Dim badgeObjColl As ManagementObjectCollection = lnlBadgeSearcher.Get
                    Dim accessLevels As List(Of Integer) = New List(Of Integer)
                    ' Only a single match is kept; zero or several matches leave
                    ' lnlBadgeInstanceOld Nothing, which ends the method at the check below.
                    If (badgeObjColl.Count = 1) Then
                        For Each manageObj As ManagementObject In badgeObjColl
                            lnlBadgeInstanceOld = manageObj
                        Next
                    End If

                    If (lnlBadgeInstanceOld Is Nothing) Then
                        RaiseLoggedEvent("could not find old visitor badge in onguard with ID:" + obj.badge_no, LOG_TYPE.ERROR)
                        Exit Sub
                    End If
                    ' The old badge's access levels are collected before it is deleted, so the
                    ' same levels can be assigned to the copy.
                    Dim query As String = "SELECT * FROM Lnl_AccessLevelAssignment WHERE BADGEKEY='" & lnlBadgeInstanceOld("BADGEKEY") & "'"

                    Dim lnlBadgeWithAccessSearcher As New ManagementObjectSearcher(adminScope, New ObjectQuery(query))
                    badgeObjColl = lnlBadgeWithAccessSearcher.Get
                    For Each accessObj As ManagementObject In badgeObjColl
                        accessLevels.Add(accessObj("ACCESSLEVELID"))
                    Next

                    Dim lnlBadgePath As New ManagementPath("Lnl_Badge")
                    Dim optionsBadge As New ObjectGetOptions()
                    Dim lnlBadgeClass As New ManagementClass(adminScope, lnlBadgePath, optionsBadge)
                    Dim lnlBadgeInstanceNew = lnlBadgeClass.CreateInstance()
                    ' Every property is copied except the key and the print and change tracking
                    ' fields. PERSONID is replaced with the visitor id, so the copy keeps the old
                    ' badge's other values under the visitor.
                    For Each prop As PropertyData In lnlBadgeInstanceOld.Properties()
                        If (prop.Name = "BADGEKEY" OrElse prop.Name = "LASTCHANGED" OrElse prop.Name = "PRINTS" OrElse prop.Name = "LASTPRINT") Then
                            'do not transfer BADGEKEY, do not transfer LASTCHANGED, PRINT COUNT, OR LASTPRINT
                        Else
                            If (prop.Name = "PERSONID") Then
                                lnlBadgeInstanceNew(prop.Name) = lnlVisitorId
                            Else
                                lnlBadgeInstanceNew(prop.Name) = lnlBadgeInstanceOld(prop.Name)

                            End If

                        End If
                    Next

                    ' The local badge row is matched by the prefixed OnGuard BADGEKEY and
                    ' soft-deleted, not removed.
                    Dim nRows As Integer = g_dbConn.ExecuteNonQuery("UPDATE badges set deleted_at=NOW(), updated_at=NOW() WHERE external_id='" & GetExternalIDPrefix() & lnlBadgeInstanceOld("BADGEKEY") & "'", sErr, Nothing, Nothing)
                    ' The old badge is deleted before the copy is stored, so the two never exist
                    ' in OnGuard together.
                    lnlBadgeInstanceOld.Delete()
                    RaiseLoggedEvent("ES: Visitor Badge Old Removed.", LOG_TYPE.INFORMATION)
                    Dim outp As ManagementPath = lnlBadgeInstanceNew.Put()
                    RaiseLoggedEvent("ES: Visitor Badge New Created.", LOG_TYPE.INFORMATION)
                    Dim outParams As ManagementBaseObject = Nothing
                    outParams = Nothing
                    outParams = lnlBadgeInstanceNew.GetMethodParameters("AssignAccessLevel")

                    ' All collected levels go in one call; a badge that had none passes an empty
                    ' array.
                    outParams("LevelIn") = accessLevels.ToArray()


                    lnlBadgeInstanceNew.InvokeMethod("AssignAccessLevel", outParams, Nothing)

                    ' get the new badgeId out of outp which should be like the following Lnl_Badge.BADGEKEY="23"

                    Dim bnew As String = outp.RelativePath.ToString
                    ' Only the text after the last "=" is kept and its quotes are removed, so
                    ' BADGEKEY="23" gives 23.
                    bnew = bnew.Substring(bnew.LastIndexOf("=") + 1).Replace("""", "")
                    query = "SELECT * FROM Lnl_Badge WHERE BADGEKEY='" + bnew + "'"

                    Dim lnlBadgeSelectSearcher As New ManagementObjectSearcher(adminScope, New ObjectQuery(query))
                    badgeObjColl = lnlBadgeSelectSearcher.Get
                    ' The in-memory copy is dropped and replaced by the stored badge read back by
                    ' its key, so the mapped data reflects what OnGuard saved.
                    lnlBadgeInstanceNew.Dispose()
                    lnlBadgeInstanceNew = Nothing
                    For Each badgeObjNew As ManagementObject In badgeObjColl
                        lnlBadgeInstanceNew = badgeObjNew
                    Next
                    ' If the read-back finds nothing, no badge update is raised and nothing is
                    ' logged.
                    If (lnlBadgeInstanceNew IsNot Nothing) Then
                        Dim badgeData As BadgeData = OnGuardMapBadge(lnlBadgeInstanceNew, Nothing, Nothing, Nothing, "", True)
                        allBadges.Clear()
                        allBadges.Add(badgeData)
                        ' The mapped badge is published first, then group membership is refreshed
                        ' for its external id, the same order EventBadgeUpdateHandler uses.
                        RaiseBadgesUpdated(allBadges)
                        UpdateGroupsUsersForSingleBadge(badgeData.external_id, "")
                        RaiseLoggedEvent("ES: Visitor Badge Done.", LOG_TYPE.INFORMATION)
                    End If
                End If
            Catch ex As Exception
                ' Any WMI or database failure in the visitor steps ends here. Steps already done,
                ' such as the visitor Put or the local updates, are not undone.
                RaiseLoggedEvent("Error Adding OnGuard Visitor:" & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Returns False with sErr set when the door, reader or source cannot be resolved. conn and
    ''' trans are passed to each local lookup so they run in the caller's transaction.
    ''' </summary>
    Private Function AddReaderActivity(dr As DataRow, ByRef sErr As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As Boolean
        Dim bRet As Boolean = False
        Dim eventDate As Date = Now
        Dim eventOutDate As Date = Now
        Dim sMsg As String = ""
        ' The processed flags stop a login or logout that was already sent from being sent again.
        Dim bIsLoggedIn As Boolean = NullToBoolean(dr("login_processed"), False)
        Dim bIsLoggedOut As Boolean = NullToBoolean(dr("logout_processed"), False)

        Dim sReaderID As String = NullToString(dr("reader_id"), "")
        Dim sReaderName As String = NullToString(dr("reader_name"), "")
        Dim nDoorID As Integer = NullToInteger(dr("door_id"), -1)
        Dim sDoorName As String = ""
        Dim sSQL As String
        ' When the activity names a door, the door must exist, and its external_entry_reader_id,
        ' if set, replaces the row's reader_id.
        If nDoorID <> -1 Then
            sSQL = "SELECT * from doors where id=" & nDoorID
            Dim rows As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, conn, trans, "")
            ' Both a missing door and a duplicated door id fail here.
            If rows Is Nothing OrElse rows.Count <> 1 Then

                sErr = "Could not Find Door for id " & nDoorID
                RaiseLoggedEvent("Error sending activity to OnGuard: " & sErr, LOG_TYPE.ERROR)
                Return False
            End If
            sDoorName = NullToString(rows(0)("name"), "")
            Dim sReaderNameWithDoor As String = NullToString(rows(0)("external_entry_reader_id"), "")
            If Not String.IsNullOrEmpty(sReaderNameWithDoor) Then
                sReaderID = sReaderNameWithDoor
            End If

        End If
        Dim nReaderID As Long
        ' The reader id must be numeric; a value such as an empty string fails here before any
        ' query runs.
        If Not Long.TryParse(sReaderID, nReaderID) Then
            sErr = "Badge Activity reader not found."
            RaiseLoggedEvent("Error sending activity to OnGuard: " & sErr, LOG_TYPE.ERROR)
            Return False
        End If
        sSQL = "SELECT * from readers where id=" & nReaderID
        Dim rows1 As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, conn, trans, "")
        ' The reader row is only checked to exist exactly once; none of its columns are used.
        If rows1 Is Nothing OrElse rows1.Count <> 1 Then

            sErr = "Badge Activity reader not found."
            RaiseLoggedEvent("Error sending activity to OnGuard: " & sErr, LOG_TYPE.ERROR)
            Return False
        End If

        ' The event source is one configured name for every reader; if it is empty, every activity
        ' fails here.
        Dim sSource As String = m_sDataConduITSourceName
        ' The prefix is added only when a door name was found, so an activity without a door sends
        ' an empty door name.
        If String.IsNullOrEmpty(m_sDataConduITDoorPrefix) = False AndAlso String.IsNullOrEmpty(sDoorName) = False Then
            sDoorName = m_sDataConduITDoorPrefix & sDoorName
        End If
        If sSource = "" Then
            sErr = "No Panel Associated with reader"
            RaiseLoggedEvent("Error sending reader activity to OnGuard: " & sErr, LOG_TYPE.ERROR)
            Return False
        End If
        Dim sUserName As String = "Unknown User"
        Dim sDoorNameTemp As String = "Unknown Door"
        ' Empty or null names fall back to fixed labels used only in the message text.
        If dr("user_name") IsNot DBNull.Value AndAlso Not String.IsNullOrEmpty(dr("user_name")) Then
            sUserName = NullToString(dr("user_name"), "")
        End If
        If dr("door_name") IsNot DBNull.Value AndAlso Not String.IsNullOrEmpty(dr("door_name")) Then
            sDoorNameTemp = NullToString(dr("door_name"), "")
        End If

        Dim rightNow = Now

        Try
            ' Login and logout are checked separately, so a row with both timestamps unprocessed
            ' sends two events. If parsing the logout time throws, the login event has already
            ' been sent.
            If Not bIsLoggedIn AndAlso dr("logged_in_at") IsNot DBNull.Value Then
                eventDate = DateTime.Parse(NullToString(dr("logged_in_at"), ""))
                sMsg = "Login by '" & sUserName & "' to Door '" & sDoorNameTemp & "' at Reader '" & sReaderName & "'"
                SendIncomingEvent(sSource, sDoorName, eventDate, sMsg, "", False, False, True, sErr)
            End If
            If Not bIsLoggedOut AndAlso dr("logged_out_at") IsNot DBNull.Value Then
                eventOutDate = DateTime.Parse(NullToString(dr("logged_out_at"), ""))
                sMsg = "Logout by '" & sUserName & "' to Door '" & sDoorNameTemp & "' at Reader '" & sReaderName & "'"
                SendIncomingEvent(sSource, sDoorName, eventOutDate, sMsg, "", False, False, True, sErr)

            End If
            ' SendIncomingEvent's own outcome is not checked here; only an exception makes the
            ' method return False.
            bRet = True
        Catch ex As Exception
            RaiseLoggedEvent("Onguard AddReaderActivity Exception: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
            bRet = False
        End Try
        Return bRet

    End Function

End Class
