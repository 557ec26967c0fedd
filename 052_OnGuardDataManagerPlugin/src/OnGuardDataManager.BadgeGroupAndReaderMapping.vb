' Translates rows read from OnGuard into the application's badge, group, group-user, group-reader,
' group-zone, reader and picture records, one row per call. Each mapper copies source keys into
' external_id and the external_data fields, then resolves local IDs through g_dbConn lookups on
' external IDs carrying GetExternalIDPrefix(). It may also use caller-supplied hashtables or lists
' instead of those lookups. Returning Nothing is the shared signal that a row should be skipped: a
' required key is missing, a filter excludes it, or a dependent record such as a group, user or
' zone cannot be resolved. Date columns are read in one of several source formats, converted to
' UTC and stored with an Unspecified kind.
Imports System.Data.Common
Imports System.Management
Imports System.Reflection
Imports DataManagerBase
Imports Newtonsoft
Imports Newtonsoft.Json
Imports ParallelExtensionsExtras
Imports Ralvaria.Forms
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logger
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Utilities.modGeneral
Imports Ralvaria.Utilities.SQLUtils


Partial Public Class OnGuardDataManager
    Inherits DataManagerBase.cBaseDataManager

    'NOTE: Maps are organized here in order to better organize reports
    ' and other methods gathering multiple kinds of data

#Region "Filters"

#End Region

#Region "Mapping"

    ''' <summary>
    ''' sSoftwareEventExt is prepended to every column name, so a prefixed row shape can be mapped
    ''' with the same code. bWMIMap picks how ACTIVATE and DEACTIVATE are decoded. When a hashtable
    ''' is passed, it replaces the per-row database lookup for that value.
    ''' </summary>
    Public Function OnGuardMapBadge(queryOBJ As Object, Optional htUserIDs As Hashtable = Nothing,
                             Optional htBadgeTypes As Hashtable = Nothing, Optional htBadgeStatus As Hashtable = Nothing,
                             Optional sSoftwareEventExt As String = "", Optional bWMIMap As Boolean = True) As BadgeData 'Map Badge
        'Translate OnGuard Badge to Ralvaria Badge
        '    User_ID -- used to identify the individual badge holder in this application
        Dim newBadge As New BadgeData()

        ' BADGEKEY, ID and PERSONID are all required. If any of them comes back empty, the row is
        ' dropped at the check below before anything else is mapped.
        newBadge.external_id = NullToString(queryOBJ(sSoftwareEventExt & "BADGEKEY"), "")
        newBadge.external_data = NullToString(queryOBJ(sSoftwareEventExt & "LASTCHANGED"), "")

        newBadge.badge_no = NullToString(queryOBJ(sSoftwareEventExt & "ID"), "") ' NOTE: Not external_data_3 because it is different in Report (see report spec)

        'user ID ie. PERSON ID
        newBadge.external_data_2 = NullToString(queryOBJ(sSoftwareEventExt & "PERSONID"), "")

        ' A Nothing result means the badge is skipped, so callers must tolerate Nothing for rows
        ' without a key, badge number or person.
        If String.IsNullOrEmpty(newBadge.external_id) OrElse String.IsNullOrEmpty(newBadge.badge_no) OrElse String.IsNullOrEmpty(newBadge.external_data_2) Then
            Return Nothing
        Else

            'Assign Badge Type
            'Assign badge status
            'Default in case null values from query
            Dim dtUndefined As DateTime = Nothing
            ' Nothing assigned to a DateTime is DateTime.MinValue, so both dates start at MinValue
            ' until a parse succeeds.
            Dim dtActivate As DateTime = dtUndefined

            Dim bHasActivate As Boolean = False
            Dim bHasDeactivate As Boolean = False

            Dim dtDeactivate As DateTime = dtUndefined

            ' On the WMI path, ManagementDateTimeConverter parses DMTF datetime strings. A missing
            ' or malformed value throws, and the catch leaves the matching flag False, so that
            ' date is simply not set on the badge.
            If bWMIMap Then
                Try
                    dtActivate = ManagementDateTimeConverter.ToDateTime(queryOBJ(sSoftwareEventExt & "ACTIVATE"))

                    dtActivate = dtActivate.ToUniversalTime
                    ' The result is converted to UTC and then marked Unspecified, so later code
                    ' will not treat it as local and shift it a second time.
                    dtActivate = DateTime.SpecifyKind(dtActivate, DateTimeKind.Unspecified)
                    bHasActivate = True
                Catch ex As Exception
                    bHasActivate = False
                End Try
                Try

                    dtDeactivate = ManagementDateTimeConverter.ToDateTime(queryOBJ(sSoftwareEventExt & "DEACTIVATE"))

                    dtDeactivate = dtDeactivate.ToUniversalTime
                    dtDeactivate = DateTime.SpecifyKind(dtDeactivate, DateTimeKind.Unspecified)
                    bHasDeactivate = True
                Catch ex As Exception
                    bHasDeactivate = False
                End Try
            Else
                'Badge Type Filter
                If Not (sSoftwareEventExt Is "") AndAlso m_lstBadgeTypeFilter.Count > 0 Then

                    ' The type filter applies only when a prefix is given and the filter list is
                    ' non-empty. m_bExcludeSelectedBadgeTypes decides whether a listed type is
                    ' dropped or is the only kind kept.
                    Dim sBadgeTypeID As String = NullToString(queryOBJ(sSoftwareEventExt & "TYPE"), "")

                    'Parse badge filters to determine if this badge type is allowed
                    'Exclusion:
                    'If this is an excluded badget type, return nothing
                    If m_bExcludeSelectedBadgeTypes And m_lstBadgeTypeFilter.Contains(sBadgeTypeID) Then
                        Return Nothing
                    ElseIf Not m_bExcludeSelectedBadgeTypes And Not m_lstBadgeTypeFilter.Contains(sBadgeTypeID) Then
                        'Inclusion:
                        'If the allowed badget types don't contain this badge type, return nothing
                        Return Nothing

                    End If
                End If

                ' An unprefixed row carries date strings for TryParse. A failed parse leaves the
                ' value at MinValue, which the MinValue checks below then ignore.
                If sSoftwareEventExt = "" Then
                    DateTime.TryParse(queryOBJ(sSoftwareEventExt & "ACTIVATE"), dtActivate)
                    DateTime.TryParse(queryOBJ(sSoftwareEventExt & "DEACTIVATE"), dtDeactivate)
                Else
                    'Default value; records that creation is a 1970 (Jan 1st 00:00)
                    dtActivate = New DateTime(1970, 1, 1, 0, 0, 0, 0)
                    ' Prefixed rows carry dates as milliseconds since 1970-01-01. For example,
                    ' 86,400,000 gives 1970-01-02 00:00, and that value then goes through the UTC
                    ' conversion below.
                    dtDeactivate = New DateTime(1970, 1, 1, 0, 0, 0, 0)
                    ' Milliseconds since Jan 1st 1970
                    Dim dtActivateNumerical As Double = queryOBJ(sSoftwareEventExt & "ACTIVATE")
                    Dim dtDeactivateNumerical As Double = queryOBJ(sSoftwareEventExt & "DEACTIVATE")
                    ' These DateTimes have an Unspecified kind, so the ToUniversalTime call below
                    ' treats them as local time and shifts them by the machine's offset.
                    dtActivate = dtActivate.AddMilliseconds(dtActivateNumerical)
                    dtDeactivate = dtDeactivate.AddMilliseconds(dtDeactivateNumerical)
                End If
                'OnGuard displays an expiration date but
                'the actual date stored is 1 second shy of 
                'the original date
                'For Example:
                'Internally, onGuard expires someone on June 30th 2014
                '11:59:59 PM
                'but the displayed value in onGuard is Jun 30 2014 12:00:00

                If dtActivate > Nothing Then
                    ' Only dates later than MinValue count as present; an unparsed or defaulted
                    ' value leaves bHasActivate False.
                    dtActivate = DateTime.SpecifyKind(dtActivate.ToUniversalTime, DateTimeKind.Unspecified)
                    bHasActivate = True
                End If
                ' The deactivation date is kept exactly as stored. This code adds no second to
                ' compensate for the one-second difference noted above.
                If dtDeactivate > Nothing Then
                    dtDeactivate = DateTime.SpecifyKind(dtDeactivate.ToUniversalTime, DateTimeKind.Unspecified)
                    bHasDeactivate = True
                End If

            End If


            If bHasActivate Then
                newBadge.activation_date = dtActivate
            End If
            If bHasDeactivate Then
                newBadge.expiration_date = dtDeactivate
            End If

            ' With no user hashtable, the person is resolved one row at a time through the users
            ' table by prefixed external_id, with -1 as the fallback. The hashtable is keyed by
            ' the unprefixed person ID, and an absent key leaves user_id unset.
            If htUserIDs Is Nothing Then
                newBadge.user_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & newBadge.external_data_2, "users", "external_id", -1, True, Nothing, Nothing, False)
            Else
                If htUserIDs.ContainsKey(newBadge.external_data_2.ToString) Then
                    newBadge.user_id = htUserIDs.Item(newBadge.external_data_2.ToString)
                End If
            End If
            ' A badge with no TYPE value gets badge_type_id -1 and skips both lookups.
            If String.IsNullOrEmpty(NullToString(queryOBJ(sSoftwareEventExt & "TYPE"), "")) Then
                ' Missing Credential Badge Type
                newBadge.badge_type_id = -1
            Else
                If htBadgeTypes Is Nothing Then

                    newBadge.badge_type_id = g_dbConn.GetIDFromField(NullToString(queryOBJ(sSoftwareEventExt & "TYPE"), ""), "badge_types", "external_id", -1, True, Nothing, Nothing, False)
                Else
                    ' The hashtable is keyed by the raw TYPE string, without the external ID
                    ' prefix used by the database lookup above.
                    newBadge.badge_type_id = htBadgeTypes.Item(NullToString(queryOBJ(sSoftwareEventExt & "TYPE"), "").ToString)
                End If
            End If

            'Map Badge Status:
            Dim sBadgeStatus As String = NullToString(queryOBJ(sSoftwareEventExt & "STATUS"), "")
            ' An empty status is treated as "1", and "1" is the only status regarded as valid.
            If String.IsNullOrEmpty(sBadgeStatus) Then
                sBadgeStatus = "1"
            End If
            ' Any other status makes invalid non-empty with the status name. The name comes either
            ' from Lnl_BadgeStatus, matching NAME on ID, or from the hashtable, where DBNull
            ' becomes an empty string.
            If sBadgeStatus <> "1" Then
                'If the status is not valid, map the new status to the machine value and invalidate badge

                If htBadgeStatus Is Nothing Then
                    newBadge.invalid = g_dbConn.GetFieldFromField(sBadgeStatus, "Lnl_BadgeStatus", "NAME", "", Nothing,
                                                                   Nothing, "ID", "")
                Else
                    If htBadgeStatus.Item(sBadgeStatus) Is DBNull.Value Then
                        newBadge.invalid = ""
                    Else
                        newBadge.invalid = htBadgeStatus.Item(sBadgeStatus)
                    End If
                End If
            Else
                'If the status is valid and the user has specified they want to deactivate based on the deactivation
                'date within the badge invalidate it
                If m_bBadgeDeactivation AndAlso bHasDeactivate And dtDeactivate < Now.ToUniversalTime Then
                    newBadge.invalid = "Expired"
                Else
                    newBadge.invalid = ""
                End If

            End If

#Region "Custom Fields"
            'Custom Field Mapping:
            If Not (m_CustomBadgeFields Is Nothing) AndAlso m_CustomBadgeFields.Count > 0 Then
                ' Each key of m_CustomBadgeFields is a source column name, and its value names the
                ' BadgeData field to fill.
                For Each sFieldName As String In m_CustomBadgeFields.Keys
                    Try
                        Dim sDatabaseVal As String

                        sDatabaseVal = NullToString(queryOBJ(sSoftwareEventExt & sFieldName), "")

                        ' Empty source values are skipped, so they never overwrite the field.
                        If sDatabaseVal = "" Then
                            Continue For
                        End If

                        Dim sKeyVal As String
                        'Get the column assignment for this Custom field
                        sKeyVal = NullToString(m_CustomBadgeFields(sFieldName), "")

                        ' Reflection looks up a public field by that name. A name with no matching
                        ' field is ignored, and any exception is swallowed so one bad mapping does
                        ' not stop the others.
                        Dim fiFieldInfo As FieldInfo = GetType(BadgeData).GetField(sKeyVal)

                        'Only assign if the field exists on the badge:
                        If Not (fiFieldInfo Is Nothing) Then
                            fiFieldInfo.SetValue(newBadge, sDatabaseVal)
                        End If

                    Catch ex As Exception

                    End Try
                Next
            End If

#End Region


            Return newBadge
        End If

    End Function
    ''' <summary>
    ''' ID becomes the external key and Name the group name. SEGMENTID goes to external_data when
    ''' the row's table has that column, otherwise the string "0" is used.
    ''' </summary>
    Public Function OnGuardMapGroup(queryobj As DataRow) As GroupData      'Mapping for Import Data Outbound
        Dim newGroup As New GroupData()
        newGroup.external_id = queryobj("ID")
        If TypeOf queryobj Is DataRow Then
            If queryobj.Table.Columns.Contains("SEGMENTID") Then
                newGroup.external_data = queryobj("SEGMENTID")
            Else
                newGroup.external_data = "0"
            End If
        Else
            newGroup.external_data = "0"

        End If
        newGroup.name = queryobj("Name")

        Return newGroup
    End Function
    ''' <summary>
    ''' htBadgeLookup maps a badge key to a user ID, and every lookup depends on it. An empty or
    ''' missing table makes every row return Nothing.
    ''' </summary>
    Public Function OnGuardMapGroupUser(queryobj As Object, conn As DbConnection,
                                        htBadgeLookup As Hashtable, Optional bWMIMap As Boolean = True) As GroupUserData 'Map the link between a user who has a badge with the badge access to ag group
        Dim newGroupUser As New GroupUserData
        Dim dtNow As DateTime = DateTime.UtcNow
        Dim dtActivate As DateTime
        Dim bHasActivate As Boolean = False
        Dim bHasDeactivate As Boolean = False


        'Mapped via Delete_Key from AccessLevel table
        newGroupUser.external_id = NullToString(queryobj("ACCESSLEVELID"), "") & ":" & NullToString(queryobj("BADGEKEY"), "")
        ' external_id joins access level and badge key as "level:badge". The badge key alone is
        ' kept here and is also the key into htBadgeLookup below.
        newGroupUser.external_data = NullToString(queryobj("BADGEKEY"), "")

        Dim dtDeactivate As DateTime

        'Pivotal mapping of user to specific access level
        'mis-named, it is actually the access level in OnGuard
        Dim iGroupID As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix() & NullToString(queryobj("ACCESSLEVELID"), ""), "groups", "external_id", -1,
                                       True, conn, Nothing, False)
        newGroupUser.group_id = iGroupID

        Dim iUserID As Integer

        'User ID was already looked up with its badge ID originally
        Dim sUserID As String

        If htBadgeLookup Is Nothing OrElse htBadgeLookup.Count = 0 Then
            Return Nothing
        Else
            ' user ids mapped from badge lookup
            sUserID = NullToString(htBadgeLookup.Item(newGroupUser.external_data), "")
            If sUserID Is Nothing OrElse sUserID = "" Then
                Return Nothing
            Else

                ' The looked-up value is converted to Integer by the language's implicit
                ' conversion, so it must be numeric text.
                iUserID = sUserID
                'during the sending process, the value is then converted to a local user ID on the 
                'external database

                newGroupUser.user_id = iUserID
                If bWMIMap Then

                    ' These WMI date parses mirror the badge mapper: a failure leaves the flag
                    ' False, and that date is left unset.
                    Try

                        dtActivate = ManagementDateTimeConverter.ToDateTime(queryobj("ACTIVATE")).ToUniversalTime
                        dtActivate = DateTime.SpecifyKind(dtActivate, DateTimeKind.Unspecified)

                        bHasActivate = True
                    Catch ex As Exception
                        bHasActivate = False
                    End Try
                    Try
                        dtDeactivate = ManagementDateTimeConverter.ToDateTime(queryobj("DEACTIVATE")).ToUniversalTime
                        dtDeactivate = DateTime.SpecifyKind(dtDeactivate, DateTimeKind.Unspecified)

                        bHasDeactivate = True
                    Catch ex As Exception
                        bHasDeactivate = False

                    End Try

                Else
                    ' On the non-WMI path, empty date strings are skipped outright, and a value
                    ' TryParse rejects also leaves the flag False.
                    If Not (queryobj("ACTIVATE") = "") Then
                        Try
                            If DateTime.TryParse(queryobj("ACTIVATE"), dtActivate) Then
                                dtActivate = DateTime.SpecifyKind(dtActivate.ToUniversalTime, DateTimeKind.Unspecified)

                                bHasActivate = True
                            End If
                        Catch ex As Exception
                            bHasActivate = False
                        End Try
                    End If

                    If Not (queryobj("DEACTIVATE") = "") Then


                        Try
                            If DateTime.TryParse(queryobj("DEACTIVATE"), dtDeactivate) Then
                                dtDeactivate = DateTime.SpecifyKind(dtDeactivate.ToUniversalTime, DateTimeKind.Unspecified)
                                bHasDeactivate = True
                            End If
                        Catch ex As Exception
                            bHasDeactivate = False
                        End Try
                    End If
                End If

                If bHasActivate Then
                    ' The date is formatted with ISO_8601_FORMAT and read back with CDate, so only
                    ' the precision that format keeps reaches the record.
                    newGroupUser.activation_date = CDate(dtActivate.ToString(ISO_8601_FORMAT))
                End If


                If bHasDeactivate Then
                    newGroupUser.expiration_date = CDate(dtDeactivate.ToString(ISO_8601_FORMAT))
                End If

                ' A user ID of -1 is treated as "no user for this badge", and the row is dropped.
                If iUserID = -1 Then 'No UserID found in Lnl_Card table
                    Return Nothing
                Else
                    Return newGroupUser ' ~~~~~~~~~~~~Main Return~~~~~~~~~~~~~~~~~
                End If
            End If
        End If

    End Function
    ''' <summary>
    ''' One row links an access level to a reader and a time zone. bNullOnInvalidReader decides
    ''' whether an unknown reader drops the row or keeps it with reader_id -1.
    ''' </summary>
    Public Function OnGuardMapGroupReader(queryobj As DataRow, conn As DbConnection, Optional bNullOnInvalidReader As Boolean = True) As GroupReaderData 'Map Access Control Assignment
        Dim newGroupReader As New GroupReaderData


        Dim sResult As String

        ' PANELID and READERID are joined with no separator before ":" and the level. For example,
        ' panel "3", reader "12" and level "7" give "312:7", while external_data_2 becomes "3:12".
        sResult = NullToString(queryobj("PANELID"), "") & NullToString(queryobj("READERID"), "") & ":" &
                  NullToString(queryobj("ACCESSLEVELID"), "")

        newGroupReader.external_id = sResult
        'mapped to group control ID
        newGroupReader.external_data = NullToString(queryobj("ACCESSLEVELID"), "")

        newGroupReader.external_data_2 = NullToString(queryobj("PANELID"), "") & ":" &
                                         NullToString(queryobj("READERID"), "")

        'Access Level TimeZone ID
        newGroupReader.external_data_3 = NullToString(queryobj("TIMEZONEID"), "")

        Dim iGroupID As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix() & NullToString(queryobj("ACCESSLEVELID"),
                                                               ""), "groups", "external_id",
                                       -1, True, conn, Nothing, False)
        newGroupReader.group_id = iGroupID

        ' Without a local group for the access level there is nothing to attach the reader to, so
        ' the row is skipped.
        If iGroupID = -1 Then
            Return Nothing
        Else

            ' The reader is found by the prefixed "panel:reader" external_id, the same shape
            ' OnGuardMapReader stores.
            Dim iReaderID As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix() & NullToString(queryobj("PANELID"),
                                                               "") & ":" & NullToString(queryobj("READERID"), ""),
                                                               "readers", "external_id",
                                                               -1, False, conn, Nothing, False)

            If iReaderID = -1 AndAlso bNullOnInvalidReader Then
                Return Nothing
            Else
                newGroupReader.reader_id = iReaderID


                ' The time zone lookup result is stored even when it is -1; only a missing group
                ' or reader can cause a skip.
                Dim iTimeZoneID As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix() & NullToString(queryobj("TIMEZONEID"), ""), "timezones", "external_id",
                                           -1, False, conn, Nothing, False)
                newGroupReader.timezone_id = iTimeZoneID




                Return newGroupReader
            End If
        End If
    End Function
    ''' <summary>
    ''' Builds a group-to-zone link by finding the zone of the reader that matches the row's panel
    ''' and reader.
    ''' </summary>
    Public Function OnGuardMapGroupZone(queryobj As DataRow, conn As DbConnection) As GroupZoneData          'Zoning not in use
        Dim newGroupReader As New GroupZoneData
        Dim sResult As String
        sResult = queryobj("PANELID") & queryobj("READERID") & ":" & queryobj("ACCESSLEVELID")
        newGroupReader.external_id = sResult
        newGroupReader.external_data = ""

        Dim iGroupID As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix() & (queryobj("ACCESSLEVELID").ToString),
                                                           "groups", "external_id",
                                       -1, True, conn, Nothing, False)
        newGroupReader.group_id = iGroupID

        'Match door to zone
        Dim sResult2 As String

        ' The reader row is matched on prefixed "panel:reader" external_id, and its zone_id column
        ' is read as a string with "" as the fallback.
        sResult2 = g_dbConn.GetFieldFromField(GetExternalIDPrefix() & queryobj("PANELID") & ":" & queryobj("READERID").ToString,
                                             "readers", "zone_id", "", conn, Nothing, "external_id", "")
        If sResult2 Is Nothing OrElse sResult2 = "" Then
            Return Nothing
        End If

        ' The zone text is converted to Integer. An empty result and a -1 result both cause the
        ' row to be skipped.
        Dim iZoneId As Integer = sResult2
        newGroupReader.zone_id = iZoneId

        If iZoneId = -1 Then
            Return Nothing
        Else

            Return newGroupReader
        End If

    End Function
    ''' <summary>
    ''' The controller ID is found with a linear scan of lstPanels: the first panel whose
    ''' external_id equals PANELID supplies its external_data. If none matches, the controller ID
    ''' stays empty.
    ''' </summary>
    Public Function OnGuardMapReader(queryOBJ As Object, lstPanels As List(Of BaseData)) As ReaderData        'Mapping For Readers Outbound
        Dim sControllerID As String = ""

        For Each panel As BaseData In lstPanels
            If panel.external_id = queryOBJ("PANELID") Then
                sControllerID = panel.external_data
                Exit For
            End If
        Next

        ' "panel:reader" is the key format that the group-reader and group-zone mappers later
        ' search for in the readers table.
        Dim sDevice As String = queryOBJ("PANELID") & ":" & queryOBJ("READERID")
        Dim newReader As New ReaderData
        newReader.external_id = sDevice
        newReader.external_data = sControllerID
        newReader.name = queryOBJ("NAME")


        ' With a prefix set, external_data_2 becomes prefix, underscore, name. For example, prefix
        ' "ALM" and name "Door 1" give "ALM_Door 1".
        If Not String.IsNullOrEmpty(m_sAlarmLogicalDeviceReaderPrefix) Then
            newReader.external_data_2 = m_sAlarmLogicalDeviceReaderPrefix & "_" & newReader.name
        End If




        Return newReader

    End Function
    ''' <summary>
    ''' PERSONID fills both external_id and employee_no, and LASTCHANGED is kept in external_data.
    ''' </summary>
    Public Function OnGuardMapPicture(queryOBJ As Object) As PictureData
        Dim point As PictureData = New PictureData()
        Try
            point.external_id = NullToString(queryOBJ("PERSONID"), "")
            point.external_data = NullToString(queryOBJ("LASTCHANGED"), "")

            ' With m_bUseOpenAccess set, DATA is Base64 text to decode; otherwise the column is
            ' assigned to picture directly.
            If m_bUseOpenAccess Then
                point.picture = Convert.FromBase64String(NullToString(queryOBJ("DATA"), ""))
            Else
                point.picture = queryOBJ("DATA")
            End If

            point.employee_no = NullToString(queryOBJ("PERSONID"), "")
        Catch ex As Exception
            ' Failures are logged with the stack trace, and the partly filled object is still
            ' returned instead of Nothing.
            Me.RaiseLoggedEvent("Failed to Map Picture: " & ex.StackTrace, LOG_TYPE.ERROR)
        End Try
        Return point
    End Function

#End Region

End Class
