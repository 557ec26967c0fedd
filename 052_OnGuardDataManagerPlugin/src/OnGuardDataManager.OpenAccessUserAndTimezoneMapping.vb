' Converts source-system person and timezone records into the data manager's BaseData objects.
' OnGuardOpenAccessMapUser takes a person record as a JObject or a string-keyed dictionary,
' reading every key with the optional sSoftwareEventExt prefix. It builds a UserData and, when
' vehicle mappings are enabled, vehicle types, a vehicle or user-to-vehicle-type links, tied
' together with BaseDataDependency entries where an id is not yet known. Timezone rows become
' TimezoneData, and interval rows become TimezoneIntervalData once their timezone's local id is
' found through g_dbConn. SetUserCustomField writes mapped values onto public UserData fields by
' reflection.
Imports System.Data.Common
Imports System.Management
Imports System.Reflection
Imports DataManagerBase
Imports Microsoft.VisualBasic.FileIO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports OnGuardDataManagerPlugin.cOpenAccess
Imports Ralvaria
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.modGeneral

Partial Public Class OnGuardDataManager
    Inherits cBaseDataManager

    ''' <summary>
    ''' Returns a list, not a single record, because one person can yield new vehicle types, a
    ''' vehicle and link records alongside the user; the caller's lookup tables (vehicle types,
    ''' badge types, cached badges per person) decide which of those are emitted.
    ''' </summary>
    Public Function OnGuardOpenAccessMapUser(oUnknownType As Object, CompanyReference As String, sWatchListField As String, sVisitorIDReferenceField As String, sVisitorCompanyReferenceField As String, Optional sSoftwareEventExt As String = "", Optional bIsVisitor As Boolean = False, Optional bSyncEmail As Boolean = False, Optional bSyncPhoneNo As Boolean = False, Optional htUDFMappings As Hashtable = Nothing, Optional htAllVehicleTypes As Hashtable = Nothing, Optional htBadgeTypes As Hashtable = Nothing, Optional htEmployeeBadges As Hashtable = Nothing) As List(Of BaseData)
        Dim lstData As New List(Of BaseData)
        Dim u As New UserData
        Dim dict As IDictionary(Of String, Object) = Nothing
        Dim jObj As JObject = Nothing
        ' A dictionary input is copied key by key into a new JObject so that the rest of the
        ' method reads both input kinds through the same jObj indexer.
        If TypeOf (oUnknownType) Is IDictionary(Of String, Object) Then
            dict = oUnknownType
            jObj = New JObject()
            For Each k In dict.Keys
                If (dict(k) Is Nothing) Then
                    jObj(k) = Nothing
                Else
                    jObj(k) = JToken.FromObject(dict(k))
                End If
            Next
        Else
            jObj = oUnknownType
        End If

        ' A missing or non-numeric ID gives -1, which is also the key used for the cached badge
        ' lookup below.
        u.external_id = NullToInteger(jObj($"{sSoftwareEventExt}ID"), -1)


        Dim lstBadgeData As List(Of BaseData) = Nothing
        If htEmployeeBadges IsNot Nothing Then
            lstBadgeData = htEmployeeBadges(u.external_id)
        End If
        Dim sCurBadgeInvalidValue As String = ""
        ' When a badge-invalid override field is configured, its value replaces the badge status
        ' on the vehicle and on every cached badge of this user.
        If Not String.IsNullOrEmpty(m_sBadgeInvalidOverride) Then
            sCurBadgeInvalidValue = NullToString(jObj($"{sSoftwareEventExt}{m_sBadgeInvalidOverride}"))
        End If
        If m_bEnableVehicleMappings AndAlso m_lstVehicleTypeFilter IsNot Nothing AndAlso m_lstVehicleTypeFilter.Count > 0 Then
            Dim lstVehicleTypes As List(Of VehicleTypeData) = OnGuardMapVehicleType(jObj, sSoftwareEventExt)
            Dim iBadgeCount As Integer = 0
            Dim sBadgeNumber As String = ""
            Dim sBadgeStatus = ""
            ' A non-empty prefix selects the live query path; an empty prefix uses the badge list
            ' passed in htEmployeeBadges.
            If Not String.IsNullOrEmpty(sSoftwareEventExt) Then
                'Not ideal, but works - Level 4 (Standard Open Access) has a user limit, so we dont want to load all users from onguard
                'Switching to doing DB calls in this circumstance, level 3 (direct SQL) will still read from the local cache which is logged to SQL last run.
                Dim sCriteria As String = ""
                For Each iBadgeType In m_lstVehicleTypeFilter
                    sCriteria &= $"(TYPE={iBadgeType}) OR "
                Next
                ' Strips the trailing " OR " (four characters); for a filter of 3 and 5 the
                ' criteria becomes "(TYPE=3) OR (TYPE=5)", and the full query for person 42 is
                ' "PERSONID = 42 AND ((TYPE=3) OR (TYPE=5))".
                sCriteria = sCriteria.Substring(0, sCriteria.Length - 4)
                Dim _sCriteria As String = $"PERSONID = {u.external_id} AND ({sCriteria})"
                Dim _bComplete As Boolean = False, _sMessage As String = ""
                Dim j As JObject = m_cOpenAccess.RequestInstances("Lnl_Badge", 1, -1, "", -1, _sCriteria, _bComplete, _sMessage, "1.0")

                If (Integer.TryParse(j.SelectToken("count"), iBadgeCount)) Then
                    Dim ja As JArray = CType(j.SelectToken("item_list"), JArray)
                    Dim iBadgeID As Integer = 0
                    If ja.Count > 0 Then
                        ' Each badge overwrites sBadgeNumber with its ID; a badge with STATUS "1"
                        ' ends the loop with an empty status, otherwise the last badge's status
                        ' name from Lnl_BadgeStatus is kept.
                        For Each item As JToken In ja
                            Dim jobjConverted As JObject = CType(item.SelectToken("property_value_map"), JObject)
                            Integer.TryParse(CType(jobjConverted.SelectToken("ID"), String), iBadgeID)
                            sBadgeNumber = iBadgeID
                            Dim sStatus = CType(jobjConverted.SelectToken("STATUS"), String)
                            If sStatus <> "1" Then
                                sBadgeStatus = g_dbConn.GetFieldFromField(sStatus, "Lnl_BadgeStatus", "NAME", "", Nothing, Nothing, "ID", "")
                            Else
                                sBadgeStatus = ""
                                Exit For
                            End If
                        Next
                        If Not String.IsNullOrEmpty(sCurBadgeInvalidValue) Then
                            sBadgeStatus = sCurBadgeInvalidValue
                        End If
                    End If
                End If
            ElseIf lstBadgeData IsNot Nothing Then
                ' Only cached badges whose external_data_2 matches the user's id (prefixes
                ' removed) and whose badge type maps into the vehicle type filter are counted; the
                ' loop stops at the first match with an empty invalid value.
                For Each oBadgeData As BaseData In lstBadgeData
                    If TypeOf oBadgeData Is BadgeData Then
                        Dim bd = CType(oBadgeData, BadgeData)
                        If RemoveDMPrefix(bd.external_data_2) = RemoveDMPrefix(u.external_id) Then
                            If htBadgeTypes IsNot Nothing AndAlso htBadgeTypes.ContainsKey(bd.badge_type_id) AndAlso m_lstVehicleTypeFilter.Contains(htBadgeTypes(bd.badge_type_id)) Then
                                iBadgeCount += 1
                                sBadgeNumber = bd.badge_no
                                sBadgeStatus = bd.invalid
                                If Not String.IsNullOrEmpty(sCurBadgeInvalidValue) Then
                                    sBadgeStatus = sCurBadgeInvalidValue
                                End If
                                If bd.invalid = "" Then
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                Next
            End If

            ' Vehicle types not already in htAllVehicleTypes are emitted so they can be created
            ' alongside this user.
            For Each v In lstVehicleTypes
                If Not htAllVehicleTypes.ContainsKey(v.external_id) Then
                    lstData.Add(v)
                End If
            Next
            ' With at least one matching badge the person is mapped as a vehicle and the method
            ' returns here, so no UserData is added to the list in that case.
            If iBadgeCount > 0 Then
                Dim vehicle As VehicleData = OnGuardMapVehicle(jObj, htUDFMappings, sSoftwareEventExt, sBadgeNumber, sBadgeStatus)
                If htAllVehicleTypes.ContainsKey(vehicle.external_data) Then
                    vehicle.vehicle_type_id = htAllVehicleTypes(vehicle.external_data)
                End If
                ' If the vehicle's type id is still unresolved, the vehicle is attached as a
                ' dependency of the newly emitted type with the same external id, keyed on
                ' vehicle_type_id.
                If vehicle.vehicle_type_id <= 0 Then
                    For Each bsd As BaseData In lstData
                        If TypeOf (bsd) Is VehicleTypeData AndAlso bsd.external_id = vehicle.external_data Then
                            bsd.lstDependencies.Add(New BaseDataDependency("vehicle_type_id", vehicle, ""))
                            Exit For
                        End If
                    Next
                End If
                lstData.Add(vehicle)

                Return lstData
            ElseIf lstVehicleTypes IsNot Nothing AndAlso lstVehicleTypes.Count > 0 Then
                ' Without badges, each vehicle type yields a link record with external id
                ' "userId_typeId", for example "42_7"; the link depends on the user for user_id
                ' and, when the type is not yet known locally, on the type for vehicle_type_id.
                For Each v In lstVehicleTypes
                    Dim UVT As New UserVehicleTypeData
                    UVT.external_id = $"{u.external_id}_{v.external_id}"
                    Dim sSubExternalID = v.external_id
                    u.lstDependencies.Add(New BaseDataDependency("user_id", UVT, ""))
                    If Not String.IsNullOrWhiteSpace(sSubExternalID) AndAlso htAllVehicleTypes.ContainsKey(sSubExternalID) Then
                        UVT.vehicle_type_id = htAllVehicleTypes(sSubExternalID)
                    Else
                        v.lstDependencies.Add(New BaseDataDependency("vehicle_type_id", UVT, ""))
                    End If
                    lstData.Add(UVT)
                Next
            End If
        End If
        ' LASTCHANGED is stored as text in external_data; every read below tolerates missing keys
        ' through NullToString.
        u.external_data = NullToString(jObj($"{sSoftwareEventExt}LASTCHANGED"))
        u.first_name = NullToString(jObj($"{sSoftwareEventExt}FIRSTNAME"))
        u.last_name = NullToString(jObj($"{sSoftwareEventExt}LASTNAME"))
        u.mi = NullToString(jObj($"{sSoftwareEventExt}MIDNAME"))
        ' Email and phone are copied only when their sync flags are set, each in its own Try so a
        ' failure leaves the other fields mapped.
        If bSyncEmail Then
            Try
                u.email = NullToString(jObj($"{sSoftwareEventExt}EMAIL"))
            Catch ex As Exception

            End Try
        End If
        If bSyncPhoneNo Then
            Try
                u.telephone_cell = NullToString(jObj($"{sSoftwareEventExt}PHONE"))
            Catch ex As Exception

            End Try
        End If

        If m_bEnableUserGenderMappings AndAlso Not String.IsNullOrEmpty(m_sGenderField) Then
            Try
                Dim sGenderValue As String = NullToString(jObj($"{sSoftwareEventExt}{m_sGenderField}"))
                ' A value matching neither configured gender string leaves u.gender untouched.
                If sGenderValue.Equals(m_sGenderValueMale) Then
                    u.gender = 0 'male
                ElseIf sGenderValue.Equals(m_sGenderValueFemale) Then
                    u.gender = 1 'female
                End If
            Catch ex As Exception

            End Try
        End If
        Try
            ' A person is a visitor if the caller says so or the VISITOR field reads "1"; visitors
            ' take employee_no from sVisitorIDReferenceField when given, else from SSNO only when
            ' employee number sync is on.
            If bIsVisitor OrElse NullToString(jObj($"{sSoftwareEventExt}VISITOR"), "") = "1" Then
                u.is_visitor = True
                If Not String.IsNullOrEmpty(sVisitorIDReferenceField) Then
                    u.employee_no = NullToString(jObj($"{sSoftwareEventExt}{sVisitorIDReferenceField}"))
                ElseIf (m_bOnguardSyncEmployeeNo) Then
                    u.employee_no = NullToString(jObj($"{sSoftwareEventExt}SSNO"))
                End If
                If Not String.IsNullOrEmpty(sVisitorCompanyReferenceField) Then
                    u.external_data_2 = NullToString(jObj($"{sSoftwareEventExt}{sVisitorCompanyReferenceField}"))
                End If
            Else
                If (m_bOnguardSyncEmployeeNo) Then
                    u.employee_no = NullToString(jObj($"{sSoftwareEventExt}SSNO"))
                End If
                u.is_visitor = False
                ' Non-visitors get a custom field table holding just the watch-list value, keyed
                ' by the id stored under "WatchListField" in Udfs; this table is replaced, not
                ' merged, if custom UDF values are mapped further down.
                Dim hashTable As New Hashtable
                ' Udfs is shared, so it is read under m_oUDFLock.
                SyncLock m_oUDFLock
                    If Not String.IsNullOrWhiteSpace(sWatchListField) AndAlso Udfs.ContainsKey("WatchListField") Then
                        hashTable(Udfs("WatchListField")) = NullToString(jObj($"{sSoftwareEventExt}{sWatchListField}"))
                    End If
                End SyncLock
                u.htCustomFields = hashTable
            End If
        Catch ex As Exception

        End Try
        Try
            ' Runs after the visitor branch, so a configured company reference field overwrites
            ' any visitor company value placed in external_data_2.
            If CompanyReference <> "" Then
                u.external_data_2 = jObj($"{sSoftwareEventExt}{CompanyReference}")
            End If
        Catch ex As Exception

        End Try

        Dim htCustomFields As New Hashtable

        Try
            If m_CustomUserFields IsNot Nothing AndAlso m_CustomUserFields.Count > 0 Then
                ' m_CustomUserFields maps a source field name to a destination; a destination
                ' containing "(UDF" names a user-defined field id, anything else names a UserData
                ' field.
                For Each onGuardFieldName As String In m_CustomUserFields.Keys
                    Dim htCodeToDisplay As New Hashtable
                    Dim bIsCodeMap As Boolean = False

                    Dim sDMFieldName As String = m_CustomUserFields(onGuardFieldName)
                    If Not String.IsNullOrEmpty(onGuardFieldName) AndAlso Not String.IsNullOrEmpty(sDMFieldName) Then
                        If htUDFMappings IsNot Nothing AndAlso htUDFMappings.ContainsKey(onGuardFieldName) Then
                            htCodeToDisplay = htUDFMappings(onGuardFieldName)
                            bIsCodeMap = True
                        End If
                        If sDMFieldName.Contains("(UDF") Then
                            Dim sUDFDM As String = ParseUDFText(sDMFieldName)
                            If Not String.IsNullOrEmpty(sUDFDM) Then
                                Dim iUDFID As Integer = -1
                                If Integer.TryParse(sUDFDM, iUDFID) Then
                                    Try
                                        Dim fieldValue As Object = NullToString(jObj($"{sSoftwareEventExt}{onGuardFieldName}"))
                                        Dim udfData As New UDFData
                                        udfData.Fill(GetUDFType(sUDFDM, Nothing, Nothing))
                                        ' DateTime UDFs accept parseable date text or a number of
                                        ' milliseconds since 1970-01-01; for example "86400000"
                                        ' becomes 1970-01-02 00:00, stored via ToString in the
                                        ' current culture without any UTC conversion.
                                        If udfData.udf_type = UDFWithType.UDF_TYPES.DateTime Then

                                            If Not String.IsNullOrEmpty(fieldValue) Then
                                                Dim dt As Date
                                                If Not Date.TryParse(fieldValue, dt) Then

                                                    dt = New DateTime(1970, 1, 1, 0, 0, 0, 0)
                                                    dt = dt.AddMilliseconds(CDbl(fieldValue))
                                                End If
                                                htCustomFields(iUDFID) = dt.ToString
                                            End If
                                        Else
                                            Dim sValue As String
                                            ' With a code map for this field, codes absent from
                                            ' the map are stored as "None" rather than the raw
                                            ' code.
                                            If bIsCodeMap Then
                                                If htCodeToDisplay.Contains(fieldValue.ToString) Then
                                                    sValue = CStr(htCodeToDisplay(fieldValue.ToString))
                                                Else
                                                    sValue = "None"
                                                End If
                                            Else
                                                sValue = fieldValue.ToString
                                            End If
                                            htCustomFields(iUDFID) = sValue
                                        End If

                                    Catch ex As Exception
                                        ' A failure on one custom field is logged and the loop
                                        ' carries on with the next field.
                                        RaiseLoggedEvent($"Failed to set Custom field for user: {u.id}. {onGuardFieldName} field may not exist. Please Check Ongaurd Form Field name and restart OpenAccess Services", Logging.LOG_TYPE.CRITICAL)
                                    End Try
                                End If
                            End If
                        Else
                            Try
                                ' Non-UDF destinations are set by reflection on the UserData field
                                ' of that name, with date conversion handled in
                                ' SetUserCustomField.
                                SetUserCustomField(GetType(UserData), u, sDMFieldName, NullToString(jObj($"{sSoftwareEventExt}{onGuardFieldName}")))
                            Catch ex As Exception
                                RaiseLoggedEvent($"Failed to set Custom field for user: {u.id}. {onGuardFieldName} field may not exist. Please Check Ongaurd Form Field name and restart OpenAccess Services", Logging.LOG_TYPE.CRITICAL)
                            End Try
                        End If
                    End If
                Next
            End If
            ' Only a non-empty custom field table replaces the one set earlier, so a user with no
            ' mapped UDF values keeps the watch-list table.
            If htCustomFields.Count > 0 Then
                u.htCustomFields = htCustomFields
            End If

            ' The user is added inside this Try, so an exception escaping the custom field loop is
            ' logged and the user is left out of the result.
            lstData.Add(u)
            ' Applies the override value to every cached badge of this user, changing those shared
            ' BadgeData objects in place.
            If Not String.IsNullOrEmpty(sCurBadgeInvalidValue) AndAlso lstBadgeData IsNot Nothing Then
                For Each b As BadgeData In lstBadgeData
                    b.invalid = sCurBadgeInvalidValue
                Next
            End If
        Catch ex As Exception
            RaiseLoggedEvent($"Failed to set Custom field for user: {u.first_name} {u.last_name}", Logging.LOG_TYPE.CRITICAL)
        End Try
        Return lstData
    End Function

    ''' <summary>
    ''' Shared and database-free: it only reads ID, NAME and, when present, SEGMENTID from the row.
    ''' </summary>
    Public Shared Function OnGuardMapTimezone(queryOBJ As DataRow) As TimezoneData
        Dim tz As New TimezoneData
        tz.external_id = NullToInteger(queryOBJ("ID"), -1)
        If TypeOf (queryOBJ) Is DataRow Then
            ' Tables without a SEGMENTID column give external_data "0", so every timezone always
            ' carries a segment value.
            If queryOBJ.Table.Columns.Contains("SEGMENTID") Then
                tz.external_data = NullToInteger(queryOBJ("SEGMENTID"), -1)
            Else
                tz.external_data = "0"
            End If
        Else
            tz.external_data = "0"
        End If

        tz.name = NullToString(queryOBJ("NAME"))
        Return tz
    End Function

    Public Function OnGuardMapTimezoneInterval(queryobj As DataRow, conn As DbConnection, Optional bNullOnInvalidTimezone As Boolean = True) As TimezoneIntervalData
        Dim retInterval As New TimezoneIntervalData
        ' The interval's external id joins timezone and interval ids, for example TIMEZONEID 12
        ' and ID 3 give "12_3".
        retInterval.external_id = NullToString(queryobj("TIMEZONEID"), "") & "_" & NullToString(queryobj("ID"), "")
        ' The owning timezone is found by its prefixed external id in the local timezones table,
        ' using the caller's connection.
        Dim iTimezoneID As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix() + CStr(NullToInteger(queryobj("TIMEZONEID"), -1)), "timezones", "external_id", -1, True, conn, Nothing, False)
        ' A missing timezone returns Nothing only when bNullOnInvalidTimezone is set; otherwise
        ' the interval keeps timezone_id -1.
        If iTimezoneID = -1 AndAlso bNullOnInvalidTimezone Then
            Return Nothing
        Else
            retInterval.timezone_id = iTimezoneID
        End If
        If m_bUseOpenAccess Then
            ' Values from the OpenAccess path are assigned as they come, without parsing.
            retInterval.start_time = queryobj("STARTTIME")
            retInterval.end_time = queryobj("ENDTIME")

        Else
            Dim sStartTime As String = NullToString(queryobj("STARTTIME"))
            If Not String.IsNullOrEmpty(sStartTime) Then
                ' Only the start text is checked for AM/PM; the end time is parsed the same way,
                ' and an empty start leaves both times at their defaults.
                If sStartTime.Contains("AM") Or sStartTime.Contains("PM") Then
                    retInterval.start_time = DateTime.Parse(NullToString(queryobj("STARTTIME")))
                    retInterval.end_time = DateTime.Parse(NullToString(queryobj("ENDTIME")))
                Else
                    ' Text without AM/PM is read as a CIM datetime string, the
                    ' yyyymmddHHMMSS.mmmmmmsUUU form ManagementDateTimeConverter understands.
                    retInterval.start_time = ManagementDateTimeConverter.ToDateTime(CStr(queryobj("STARTTIME")))
                    retInterval.end_time = ManagementDateTimeConverter.ToDateTime(CStr(queryobj("ENDTIME")))
                End If
            End If
        End If
        ' CBool on the text accepts "True"/"False" or numeric text such as "1" and "0".
        retInterval.monday = CBool(NullToString(queryobj("MONDAY")))
        retInterval.tuesday = CBool(NullToString(queryobj("TUESDAY")))
        retInterval.wednesday = CBool(NullToString(queryobj("WEDNESDAY")))
        retInterval.thursday = CBool(NullToString(queryobj("THURSDAY")))
        retInterval.friday = CBool(NullToString(queryobj("FRIDAY")))
        retInterval.saturday = CBool(NullToString(queryobj("SATURDAY")))
        retInterval.sunday = CBool(NullToString(queryobj("SUNDAY")))

        Return retInterval
    End Function

    ''' <summary>
    ''' Only public fields are found by GetField; a name with no matching field is ignored without
    ''' error.
    ''' </summary>
    Public Overrides Sub SetUserCustomField(t As Type, ByRef u As UserData, sFieldName As String, sFieldValue As Object)
        Dim userFieldInfo As FieldInfo = t.GetField(sFieldName)
        If userFieldInfo IsNot Nothing Then

            ' Nullable date fields take empty input as Nothing, otherwise date text or epoch
            ' milliseconds created as UTC; every other field type receives the value unchanged.
            If userFieldInfo.FieldType = GetType(Date?) Then
                If String.IsNullOrEmpty(sFieldValue) Then
                    userFieldInfo.SetValue(u, Nothing)
                Else
                    Dim dt As Date
                    If Not Date.TryParse(sFieldValue, dt) Then
                        dt = New DateTime(1970, 1, 1, 0, 0, 0, 0, DateTimeKind.Utc)
                        dt = dt.AddMilliseconds(CDbl(sFieldValue))
                    End If
                    ' ToUniversalTime treats an Unspecified date as local time. Parsed
                    ' values are therefore shifted by the local offset; epoch values are already UTC.
                    dt = dt.ToUniversalTime
                    userFieldInfo.SetValue(u, CDate(dt))
                End If
            Else
                userFieldInfo.SetValue(u, sFieldValue)
            End If
        End If
    End Sub

End Class
