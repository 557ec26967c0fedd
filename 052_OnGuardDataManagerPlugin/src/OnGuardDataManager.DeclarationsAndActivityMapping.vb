' Holds the settings of a data manager that syncs OnGuard access-control data, and turns OnGuard
' area rows and badge events into the base data manager's zone and badge-activity models. The
' constructor tries to load every DLL next to the running assembly and ignores any failure.
' OnGuardMapActivity reads a database row or a live OpenAccess event, depending on
' m_bUseOpenAccess and the object's runtime type. It then resolves the reader, zone and user
' through g_dbConn and drops duplicate activities and those with no matching user.
' m_bAccessDeniedEvents, m_bOnguardIgnoreEmptyArea and m_bEnableOccupancyDebug change how an
' activity is filtered and logged.
Imports System.IO
Imports System.Management
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Data.Common
Imports Microsoft.AspNet.SignalR.Client
Imports Newtonsoft
Imports Newtonsoft.Json
Imports DataManagerBase
Imports Ralvaria.Forms
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports ParallelExtensionsExtras
Imports System.Collections.Concurrent

Partial Public Class OnGuardDataManager
    Inherits cBaseDataManager

    Dim g_htOnGuardTableCreateStatements As Hashtable = New Hashtable()
    Dim g_htOnGuardTableVersions As Hashtable = New Hashtable()

    'These need to be thread safe.
    Dim m_ConcurrentFS As ConcurrentQueue(Of String) = New ConcurrentQueue(Of String)()
    Dim m_ConcurrentPS As ConcurrentQueue(Of String) = New ConcurrentQueue(Of String)()
    Dim m_ConcurrentCS As ConcurrentQueue(Of String) = New ConcurrentQueue(Of String)()
    Dim m_ConcurrentOS As ConcurrentQueue(Of String) = New ConcurrentQueue(Of String)()

    Dim m_bFSNoSyncFailures As Boolean = True
    Dim m_bPSNoSyncFailures As Boolean = True
    Dim m_bCSNoSyncFailures As Boolean = True
    Dim m_bOSNoSyncFailures As Boolean = True
    Dim m_bCancelSync As Boolean = False

    Dim m_sSubscriptionID As String = ""

    Dim m_lstCustomFieldMappingEnabled As HashSet(Of String) = New HashSet(Of String)()

    Dim m_LargeDataStepSize As Integer = 20000
    Dim m_LargeDataFailureCount As Integer = 3

    Dim m_bUploadAttachments As Boolean = False
    Dim m_bOnlyCardholdersWithBadges As Boolean = False
    Dim m_bUseOnGuardHazardSafeAreas As Boolean = True
    Dim m_bOnGuardOccupancies As Boolean = True
    ''' <summary>
    ''' When True, an activity whose zone resolves to -1 or 0 is still returned, but it is marked so
    ''' that occupancy is not updated.
    ''' </summary>
    Dim m_bOnguardIgnoreEmptyArea As Boolean = True
    Dim m_bOnGuardActivities As Boolean = False
    Dim m_bOnguardSyncEmail As Boolean = False
    Dim m_bOnguardSyncPhoneNo As Boolean = False
    Dim m_bOnguardSyncEmployeeNo As Boolean = True

    Dim m_sCompanyMapping As String = ""
    Dim m_sCompanyReference As String = ""
    Dim m_bUseSoftwareEvents As Boolean = True
    Dim m_bLargeUserData As Boolean = False

    Dim m_lstOccupancySegments As List(Of Integer) = New List(Of Integer)
    Dim m_lstBadgeTypeFilter As List(Of Integer) = New List(Of Integer)
    Dim m_bExcludeSelectedBadgeTypes As Boolean = False

    Dim m_bUseNewPicturesFunction As Boolean = True

    ' XPE stuff
    Dim m_bSendXPEVisitors As Boolean = False
    Dim m_sWatchListField As String = ""
    Dim m_sWatchListTable As String = ""
    Dim m_sVisitHostID As String = ""
    Dim m_sVisitorIDField As String = ""
    Dim m_sVisitCompanyField As String = ""

    Dim m_bLoginActivitiesToDM As Boolean = False

    Dim m_bBadgeAndPersonSoftwareEvents As Boolean = True
    Dim m_bActivitySoftwareEvents As Boolean = True

    Dim m_iDownloadAcitivtyTimer As Integer = 16

    Dim m_bIngoreDMLastHours As Boolean = False

    Dim m_bAsyncTableWatcher As Boolean = True

    Dim m_sDataConduITSourceName As String = ""
    Dim m_sDataConduITDoorPrefix As String = ""

    Dim m_bBadgeDeactivation As Boolean = True
    Dim m_bCardholdersNoVisitors As Boolean = False
    Dim m_bCardholderSegment As Boolean = False
    Dim m_bVisitorSegment As Boolean = False
    Dim m_bAccessLevelSegment As Boolean = False
    Dim m_bReaderSegment As Boolean = False

    Dim m_bEnableOccupancyDebug As Boolean = False

    Dim m_sAlarmLogicalSourceName As String = ""
    Dim m_sAlarmLogicalDeviceReaderPrefix As String = ""

    ''' <summary>
    ''' Full sync/scan flag used to reduce number of unnecessary queries
    ''' to media presentation manager and avoid potential resource overload.
    ''' </summary>
    ''' <remarks>This will be set to true before a full scan/sync begins,
    ''' and false when the full scan is complete.
    ''' </remarks>
    Dim m_bRunningFullSync As Boolean = False


    ''' <summary>
    ''' Selects the input shapes OnGuardMapActivity and GetTimestampFromQueryObject expect:
    ''' OpenAccess DataRows or live event objects when True, DMTF-timestamped rows when False.
    ''' </summary>
    Dim m_bUseOpenAccess As Boolean = False
    Dim m_sDirectoryID As String = ""

    Dim m_iPageSize As Integer = 100
    Dim m_iPictureQuerySize As Integer = 100

    Dim m_iThreadCount As Integer = 5

    Dim m_bDontSendAccessGrantOrDeny As Boolean = False
    Dim m_bsync_fingerprints_from_onguard As Boolean = False
    Dim m_sfingerprint_type_ids As String = ""

    Dim m_bEnableSJPass As Boolean = False
    Dim m_sSJPassServer As String = ""
    Dim m_sSJPassKey As String = ""

    Dim m_bFilterActiveCardholders As Boolean = False
    Dim m_bFilterExpiredCardholders As Boolean = False
    Dim m_iFilterExpiredCardholdersDays As Integer = 365
    Dim m_bFilterApplyVisitors As Boolean = False
    Dim m_bCheckHeartbeat As Boolean = True

    Dim m_bTraceSoftwareEventsOpenAccess As Boolean = False

    Dim m_bLegacyAPI As Boolean = False

    Dim m_bEnableDeleteRecords As Boolean = True

    Dim m_iRequestTimeout As Integer = 30

    Dim m_sSubscriptionDescription As String = ""

    Dim m_bEnableVehicleMappings As Boolean = True
    Dim m_lstVehicleTypeFilter As List(Of Integer) = New List(Of Integer)
    Dim m_sVehicleLicPlateField As String = ""
    Dim m_sVehicleTypeField As String = ""
    Dim m_sVehicleIDField As String = ""
    Dim m_sVehicleCompanyNameField As String = ""

    Dim m_bEnableUserGenderMappings As Boolean = False
    Dim m_sGenderField As String = ""
    Dim m_sGenderValueMale As String = ""
    Dim m_sGenderValueFemale As String = ""

    Dim m_bCustomAccessLevelsForSRS As Boolean = False

    Dim m_htGlobalUDFMappings As Hashtable = New Hashtable()

    Dim m_bSubscribeToSoftAPBEvents As Boolean = False
    ''' <summary>
    ''' Widens the OpenAccess database filter in OnGuardMapActivity to accept access result 3 as
    ''' well as the granted result 2.
    ''' </summary>
    Dim m_bAccessDeniedEvents As Boolean = False

    ' AP-1471
    Dim m_sBadgeInvalidOverride As String = ""

    ' AP-3503
    Dim m_oTimerLock As Object = New Object()

    Dim m_bStopTimer As Boolean = False

    Dim scopeConnLock As Object = New Object()

    ''' <summary>
    ''' Lists the top-level .dll files in the executing assembly's folder and loads each one. Any
    ''' exception is caught and discarded, so a file that is not a .NET assembly (GetAssemblyName
    ''' throws before LoadFrom runs) or that fails to load never stops construction.
    ''' </summary>
    Sub New()
        'Kind of load all assemblies on init to see if brakes.
        Dim files As List(Of String) = New List(Of String)()
        Dim path As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)

        files.AddRange(System.IO.Directory.GetFiles(path, "*.dll", IO.SearchOption.TopDirectoryOnly))

        Dim assemblies As List(Of System.Reflection.Assembly) = New List(Of System.Reflection.Assembly)(files.Count)
        For Each file As String In files
            Try
                Dim assName As System.Reflection.AssemblyName = System.Reflection.AssemblyName.GetAssemblyName(file)
                Dim ass As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(file)
            Catch ex As Exception

            End Try
        Next
    End Sub

#Region "Mappings - Map OnGuard Data to DataManagerBase model"

    Public Function OnGuardMapArea(queryOBJ As DataRow, bSetHazardAndSafeAreas As Boolean) As ZoneData
        Dim zone As ZoneData = New ZoneData()

        zone.external_id = queryOBJ.Item("ID")
        zone.external_data = ""
        zone.name = queryOBJ.Item("NAME")
        ' Both flags are set only when asked for, otherwise they keep their ZoneData defaults. For
        ' example, AREATYPE 4 gives is_hazard_area True and is_muster_point False, and AREATYPE 5
        ' gives the reverse.
        If (bSetHazardAndSafeAreas) Then
            zone.is_muster_point = (queryOBJ.Item("AREATYPE") = 5)
            zone.is_hazard_area = (queryOBJ.Item("AREATYPE") = 4)
        End If

        Return zone
    End Function

    ''' <summary>
    ''' Type.GetField with only a name matches public fields of the runtime type, so properties and
    ''' non-public fields give False. A Nothing argument throws when GetType is called.
    ''' </summary>
    Public Function checkField(objectt As Object, fieldName As String) As Boolean
        Return Not objectt.GetType().GetField(fieldName) Is Nothing
    End Function

    'Gets timestamp and converts it to UTC
    Private Function GetTimestampFromQueryObject(queryOBJ As Object) As DateTime?
        ' Every branch assigns a value, so the nullable only stays empty if a conversion throws
        ' first.
        Dim timestamp As DateTime? = New DateTime?()

        If m_bUseOpenAccess Then

            ' OpenAccess database rows carry a DateTime in TIME. ToUniversalTime treats an
            ' Unspecified kind as local time.
            If TypeOf queryOBJ Is DataRow Then
                timestamp = Convert.ToDateTime(queryOBJ("TIME")).ToUniversalTime()
            Else
                'Open Acces gives us milliseconds from 1970/01/01 so we convert them
                Dim ticks As Double = queryOBJ("timestamp")
                ' Milliseconds are added to the Unix epoch. For example, 1500 gives 1970-01-01
                ' 00:00:01.5, left with Unspecified kind and not converted further.
                Dim timestampDateTime As DateTime = New DateTime(1970, 1, 1, 0, 0, 0, 0)
                timestampDateTime = timestampDateTime.AddMilliseconds(ticks)
                timestamp = timestampDateTime
            End If
        Else
            'This is already a usable UTC format.
            timestamp = ManagementDateTimeConverter.ToDateTime(queryOBJ("TIME")).ToUniversalTime()
        End If

        Return timestamp

    End Function

    ''' <summary>
    ''' Returns Nothing for a filtered access result, for an activity already stored for the same
    ''' user and timestamp, or when the badge maps to no user. Otherwise it returns a
    ''' BadgeActivityData with reader, zone, user and name filled in. queryOBJ is used late-bound,
    ''' so it must be a DataRow or an object that supports string indexing and ContainsKey.
    ''' </summary>
    Public Function OnGuardMapActivity(queryOBJ As Object,
                                      htReaderZoneMapping As Hashtable,
                                      conn As DbConnection,
                                      trans As DbTransaction) As ActivityData
        Dim Area As BadgeActivityData = New BadgeActivityData()
        Dim sReaderID As String
        If m_bUseOpenAccess Then
            If (TypeOf queryOBJ Is DataRow) Then
                ' DB activity

                If m_bAccessDeniedEvents Then
                    ' If we're sending denied events, access results 2 and 3 are OK
                    If (NullToInteger(queryOBJ("AccessResult"), -1) <> 2 AndAlso NullToInteger(queryOBJ("AccessResult"), -1) <> 3) Then
                        Return Nothing
                    End If
                Else
                    ' If NOT sending denied events, ONLY send Granted events
                    If NullToInteger(queryOBJ("AccessResult"), -1) <> 2 Then
                        Return Nothing
                    End If
                End If

                Dim timestamp = Convert.ToDateTime(queryOBJ("TIME")).ToUniversalTime()
                ' external_id joins serial number and panel. For example, SERIALNUMBER 1234 and
                ' PANELID 7 give "1234_7", and DEVICEID 3 gives the reader key "7:3".
                Area.external_id = NullToString(queryOBJ("SERIALNUMBER"), "") & "_" & NullToString(queryOBJ("PANELID"), "")
                ' external_data keeps the UTC timestamp in DMTF text form so it matches the shape
                ' stored by the non-OpenAccess branch.
                Area.external_data = ManagementDateTimeConverter.ToDmtfDateTime(timestamp)
                sReaderID = NullToString(queryOBJ("PANELID"), "") & ":" & NullToString(queryOBJ("DEVICEID"), "")
                Area.entry_granted = NullToInteger(queryOBJ("ACCESSRESULT"), -1) = 2
                Area.badge_no = NullToString(queryOBJ("CARDNUMBER"), "")
                Area.timestamp = timestamp
            Else
                ' Live activity
                Area.external_id = NullToString(queryOBJ("serial_number"), "") & "_" & NullToString(queryOBJ("controller_id"), "")
                sReaderID = NullToString(queryOBJ("controller_id"), "") & ":" & NullToString(queryOBJ("device_id"), "")
                ' The live flag is compared as text, so only a value whose string form is exactly
                ' "True" counts as granted, and a missing key means not granted.
                If queryOBJ.ContainsKey("access_granted_entry_made") Then
                    Area.entry_granted = (NullToString(queryOBJ("access_granted_entry_made"), "") = "True")
                Else
                    Area.entry_granted = False
                End If
                Area.badge_no = NullToString(queryOBJ("badge_id"), "")
                ' timestamp is milliseconds since 1970 and is used as is, with no UTC conversion.
                Dim ticks As Double = queryOBJ("timestamp")
                Dim timestampDateTime As DateTime = New DateTime(1970, 1, 1, 0, 0, 0, 0)
                timestampDateTime = timestampDateTime.AddMilliseconds(ticks)
                Area.external_data = ManagementDateTimeConverter.ToDmtfDateTime(timestampDateTime)
                Area.timestamp = timestampDateTime
            End If
        Else
            Area.external_id = NullToString(queryOBJ("SERIALNUMBER"), "") & "_" & NullToString(queryOBJ("PANELID"), "")
            ' The non-OpenAccess path has no access-result filter, so denied events come through
            ' with entry_granted False.
            Area.external_data = NullToString(queryOBJ("TIME"), "") ' HOLD ON TO ORIGINAL TIMESTAMP - NOT TO BE CONFUSED WITH 'timestamp' field
            sReaderID = NullToString(queryOBJ("PANELID"), "") & ":" & NullToString(queryOBJ("DEVICEID"), "")
            Area.entry_granted = NullToInteger(queryOBJ("ACCESSRESULT"), -1) = 2
            Area.badge_no = NullToString(queryOBJ("CARDNUMBER"), "")
            Area.timestamp = ManagementDateTimeConverter.ToDateTime(queryOBJ("TIME")).ToUniversalTime()
        End If

        ' We work out the zone using the reader - first we try to find a cached mapping
        Area.reader_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & sReaderID, "readers", "external_id", -1, True, conn, trans, False)
        RaiseLoggedEvent("OnguardMapActivity: Card Number " & Area.badge_no, LOG_TYPE.VERBOSE)
        ' With no cached mapping, each call queries LNL_READERENTERSAREA, and an empty or "-1"
        ' area becomes -1. With a mapping, a reader missing from it leaves zone_end_id unchanged.
        If (htReaderZoneMapping Is Nothing) Then
            Dim zone As String = g_dbConn.GetFieldFromField(sReaderID, "LNL_READERENTERSAREA", "AREA", -1, conn, trans,
                                                            "READER", "")
            If (Not String.IsNullOrEmpty(zone) AndAlso zone <> "-1") Then
                Area.zone_end_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & zone, "zones", "external_id", -1, True, conn, trans, False)
            Else
                Area.zone_end_id = -1
            End If
        Else
            If (htReaderZoneMapping.ContainsKey(sReaderID)) Then
                Area.zone_end_id = CInt(htReaderZoneMapping.Item(sReaderID))
            End If
        End If


        ' Some conditions go around various mode parameters...let's place this here to facilitate this
        Area.timestamp = DateTime.SpecifyKind(Area.timestamp, DateTimeKind.Unspecified)

        ' The badge number is resolved to a user, giving -1 when no badge matches. Any value not
        ' above zero sets the result to Nothing.
        Area.user_id = g_dbConn.GetFieldFromField(Area.badge_no, "badges", "user_id", -1, conn, trans, "badge_no", "")

        If (Area.user_id > 0) Then

            If Area.user_id <> -1 Then
                ' The timestamp is formatted with up to seven fraction digits, with trailing zeros
                ' dropped, to match a stored row for the same user. Any positive id found means
                ' the activity is a duplicate and is skipped.
                Dim Count As Integer = g_dbConn.ExecuteScalarQuery("select id from badge_activities where user_id=" & Area.user_id & " AND timestamp='" & Format(Area.timestamp, "yyyy-MM-dd HH:mm:ss.FFFFFFF") & "'", "", conn, trans, "")

                If Count > 0 Then
                    Return Nothing
                End If
            End If


            ' Only users not soft-deleted are read. The name is built as "last, first", for
            ' example "Smith, Ann", and stays unset if the user row is missing.
            Dim oReader As DataRowCollection = g_dbConn.GetDataRowsBySQL("SELECT first_name, last_name, current_zone_id FROM USERS LEFT join user_occupancy on user_occupancy.id=users.id WHERE users.DELETED_AT IS NULL AND users.id=" & Area.user_id, conn, trans, "")
            If (Not oReader Is Nothing AndAlso oReader.Count > 0) Then
                Area.user_name = NullToString(oReader(0).Item("last_name"), "") & ", " & NullToString(oReader(0).Item("first_name"), "")
                ' Zone values -1 and 0 both count as empty and are normalised to -1 before the
                ' occupancy-update skip is set.
                If (m_bOnguardIgnoreEmptyArea AndAlso (Area.zone_end_id = -1 OrElse Area.zone_end_id = 0)) Then
                    Area.zone_end_id = -1
                    ' Added for AP-483
                    Area.ignore_occupancy_update = True
                    RaiseLoggedEvent("OnguardMapActivity: Card " & Area.badge_no & " Ignore Empty Area ", LOG_TYPE.VERBOSE)
                End If
            End If
        Else
            Area = Nothing
        End If

        ' The reader key is logged even when Area is Nothing, which helps trace why an activity
        ' was dropped.
        If (m_bEnableOccupancyDebug) Then
            If Area IsNot Nothing Then
                RaiseLoggedEvent(Area.PrintFieldValues(), LOG_TYPE.DEBUG)
            End If
            RaiseLoggedEvent("readerID " & sReaderID, LOG_TYPE.DEBUG)
        End If

        Return Area
    End Function

#End Region
End Class
