' Converts OnGuard query results into the plugin's fingerprint, vehicle, vehicle-type and user
' models, one source record per call. Each mapper reads named properties from the record,
' optionally with a prefix in sSoftwareEventExt, and fills a new model object using configuration
' fields held on the partial class, such as m_sVehicleTypeField, m_lstCustomFieldMappingEnabled
' and m_CustomUserFields. The user mapper alone writes the shared Udfs lookup under m_oUDFLock and
' reports per-field failures through RaiseLoggedEvent instead of throwing. Caller-supplied
' hashtables connect records to existing data: person IDs to user IDs, and custom-field values to
' mapped values.
Imports System.IO
Imports System.Management
Imports OnGuardAPI
Imports OnGuardDataManagerPlugin.OnGuardEngine
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Partial Public Class OnGuardDataManager
    Inherits DataManagerBase.cBaseDataManager

#Region "Variables and Declarations"
#End Region

#Region "Declarations specific to OnGuard"

    '2023/03/28
#End Region

#Region "OnGuardDataManager functions"

    ''' <summary>
    ''' htUser must be keyed by OnGuard person ID. When the person is absent, user_id keeps its
    ''' default and the fingerprint is still returned.
    ''' </summary>
    Public Function OnGuardMapFingerprint(queryOBJ As Object, htUser As Hashtable) As FingerprintData
        Dim finger As New FingerprintData
        Dim sBodyPart As String = ""

        ' The body part is optional: if reading it throws, sBodyPart stays empty and the ID drops
        ' that segment.
        Try
            sBodyPart = "_" & queryOBJ("BiometricBodyPart")
        Catch ex As Exception

        End Try

        ' The key combines person, data type and body part. For example, PERSONID 12, DATATYPE 3
        ' and body part 1 give "12_3_1", or "12_3" when the body part cannot be read.
        finger.external_id = queryOBJ("PERSONID") & "_" & queryOBJ("DATATYPE") & sBodyPart
        finger.external_data_2 = queryOBJ("PERSONID")
        finger.external_data = queryOBJ("LASTCHANGED")

        finger.finger = queryOBJ("DATATYPE")
        ' With OpenAccess the template arrives as Base64 text and is decoded to bytes; otherwise
        ' DATA is assigned as received.
        If m_bUseOpenAccess Then
            finger.template = Convert.FromBase64String(queryOBJ("DATA"))
        Else
            finger.template = queryOBJ("DATA")
        End If

        If htUser.ContainsKey(finger.external_data_2) Then
            finger.user_id = htUser(finger.external_data_2)
        End If

        Return finger
    End Function

    ''' <summary>
    ''' Every property is read as sSoftwareEventExt plus the field name, so "ID" with prefix "X_"
    ''' reads "X_ID". Tag number and invalid flag come from the caller, not from the record.
    ''' </summary>
    Public Function OnGuardMapVehicle(queryOBJ As Object, htUDFMappings As Hashtable, sSoftwareEventExt As String, sTagNo As String, sTagInvalid As String) As Ralvaria.Models.VehicleData
        Dim vehicle As New Ralvaria.Models.VehicleData

        vehicle.external_id = NullToString(queryOBJ(sSoftwareEventExt & "ID"), "")
        vehicle.external_data = NullToString(queryOBJ(sSoftwareEventExt & m_sVehicleTypeField), "")
        vehicle.tag_no = sTagNo
        vehicle.invalid = sTagInvalid

        Dim sFirstname As String = NullToString(queryOBJ(sSoftwareEventExt & "FIRSTNAME"), "")
        Dim sLastname As String = NullToString(queryOBJ(sSoftwareEventExt & "LASTNAME"), "")

        'set license plate:
        If Not String.IsNullOrEmpty(m_sVehicleLicPlateField) Then

            If ((String.IsNullOrWhiteSpace(vehicle.name)) OrElse (vehicle.name.Length < 2)) Then
                vehicle.name = vehicle.license_plate
            End If

            vehicle.license_plate = NullToString(queryOBJ(sSoftwareEventExt & m_sVehicleLicPlateField), "")

        End If

        ' From here the vehicle name is the license plate, which is empty when no plate field is
        ' configured. The ID-field block below fills the name only if it is still empty.
        vehicle.name = vehicle.license_plate

        'set company:
        Dim bCompanyHasCustomFieldMapping As Boolean = False
        ' The company is resolved only when a company field is configured. An enabled value
        ' mapping in htUDFMappings takes priority over the raw OnGuard value.
        If Not String.IsNullOrEmpty(m_sVehicleCompanyNameField) Then
            Dim sVehicleCompany As String = ""

            If (Not htUDFMappings Is Nothing) Then
                For Each key In htUDFMappings.Keys
                    Dim sField As String = CStr(key)
                    ' A mapping applies only when its key equals the company field and that field
                    ' is listed in m_lstCustomFieldMappingEnabled. Other keys are skipped.
                    If CBool(sField = m_sVehicleCompanyNameField AndAlso m_lstCustomFieldMappingEnabled.Contains(sField)) Then
                        'We found a udf mapping for the company field and it's enabled
                        bCompanyHasCustomFieldMapping = True

                        Dim OnGuardMappedCompanyName As String = NullToString(queryOBJ(sSoftwareEventExt & m_sVehicleCompanyNameField), "")
                        Dim htCustomFieldCompanyMappings As Hashtable = CType(htUDFMappings(sField), Hashtable)
                        ' If the mapping exists but has no entry for this value, the loop ends
                        ' with sVehicleCompany still empty. Because bCompanyHasCustomFieldMapping
                        ' is already True, the raw fallback below is not used, so company_name
                        ' becomes "".
                        If Not htCustomFieldCompanyMappings.ContainsKey(OnGuardMappedCompanyName) Then
                            Exit For
                        End If

                        sVehicleCompany = htCustomFieldCompanyMappings(OnGuardMappedCompanyName)
                        Exit For
                    End If
                Next
            End If

            ' The raw value is used only when no enabled mapping was found. For example, with no
            ' mapping, OnGuard value "Acme" is stored as-is.
            If String.IsNullOrWhiteSpace(sVehicleCompany) AndAlso Not bCompanyHasCustomFieldMapping Then
                'we didn't find a mapping, so just use the actual value.
                sVehicleCompany = NullToString(queryOBJ(sSoftwareEventExt & m_sVehicleCompanyNameField), "")
            End If

            vehicle.company_name = sVehicleCompany
        End If

        If Not String.IsNullOrEmpty(m_sVehicleIDField) Then
            If String.IsNullOrEmpty(vehicle.name) Then
                vehicle.name = NullToString(queryOBJ(sSoftwareEventExt & m_sVehicleIDField), "")
            End If
            vehicle.vehicle_id_number = NullToString(queryOBJ(sSoftwareEventExt & m_sVehicleIDField), "")
        End If

        Return vehicle

    End Function

    ''' <summary>
    ''' Returns an empty list when no type field is configured or the record's value is empty.
    ''' Callers therefore never receive Nothing.
    ''' </summary>
    Public Function OnGuardMapVehicleType(queryOBJ As Object, sSoftwareEventExt As String) As List(Of Ralvaria.Models.VehicleTypeData)
        Dim lstTypes As New List(Of Ralvaria.Models.VehicleTypeData)

        If String.IsNullOrEmpty(m_sVehicleTypeField) Then
            Return lstTypes
        End If

        Dim sTypeString As String = NullToString(queryOBJ(sSoftwareEventExt & m_sVehicleTypeField), "")
        If Not String.IsNullOrEmpty(sTypeString) Then
            ' Comma-separated values become one type each, with the trimmed token as both ID and
            ' name. For example, "Car, Truck,," yields Car and Truck; blank tokens are skipped,
            ' and repeated tokens are not removed.
            Dim lstStringTokens As String() = sTypeString.Split(New Char() {","c})

            For Each sIndividualStringToken As String In lstStringTokens
                If (Not sIndividualStringToken Is Nothing) AndAlso (Not String.IsNullOrWhiteSpace(sIndividualStringToken)) Then
                    sIndividualStringToken = sIndividualStringToken.Trim

                    Dim vehicleType As New Ralvaria.Models.VehicleTypeData
                    vehicleType.external_id = sIndividualStringToken
                    vehicleType.name = sIndividualStringToken
                    lstTypes.Add(vehicleType)
                End If
            Next
        End If

        Return lstTypes

    End Function

    ''' <summary>
    ''' The WMI class path decides whether the record is treated as a visitor or a cardholder.
    ''' Custom fields are then merged on top of any watch-list field set earlier in the method.
    ''' </summary>
    Public Function OnGuardMapUser(queryOBJ As ManagementBaseObject,
                                   CompanyReference As String,
                                   sWatchListField As String,
                                   sVisitorIDReferenceField As String,
                                   sVisitorCompanyReferenceField As String, Optional bSyncEmail As Boolean = False, Optional bSyncPhoneNo As Boolean = False) As UserData

        Dim user As New UserData
        user.external_id = queryOBJ("ID")
        user.external_data = queryOBJ("LASTCHANGED")
        user.first_name = queryOBJ("FIRSTNAME")
        user.last_name = queryOBJ("LASTNAME")
        user.mi = queryOBJ("MIDNAME")

        ' Email and phone are read only on request. The try blocks let a missing property leave
        ' the field unset instead of failing the whole user.
        If bSyncEmail Then
            Try
                user.email = queryOBJ("EMAIL")
            Catch ex As Exception

            End Try
        End If

        If bSyncPhoneNo Then
            Try
                user.telephone_cell = queryOBJ("PHONE")
            Catch ex As Exception

            End Try
        End If

        '2023/03/28
        If (m_bEnableUserGenderMappings AndAlso (Not String.IsNullOrEmpty(m_sGenderField))) Then
            Try
                Dim value As String = NullToString(queryOBJ(m_sGenderField), "")
                ' The comparison is exact and case-sensitive: a match with the male value gives 0
                ' and the female value gives 1. Any other value leaves gender unchanged.
                If (value.Equals(m_sGenderValueMale)) Then
                    user.gender = 0
                ElseIf (value.Equals(m_sGenderValueFemale)) Then
                    user.gender = 1
                End If
            Catch ex As Exception

            End Try
        End If

        ' Visitors take their employee number from the configured reference field, falling back to
        ' SSNO. They may also take their company reference from a separate visitor field.
        If queryOBJ.ClassPath.Path.Contains("Lnl_Visitor") Then
            user.is_visitor = True
            If Not String.IsNullOrEmpty(sVisitorIDReferenceField) Then
                user.employee_no = queryOBJ(sVisitorIDReferenceField)
            Else
                user.employee_no = queryOBJ("SSNO")
            End If

            Try
                If Not String.IsNullOrEmpty(sVisitorCompanyReferenceField) Then
                    user.external_data_2 = queryOBJ(sVisitorCompanyReferenceField)
                End If

            Catch ex As Exception
                'improperly setup company field but, don't trap.
            End Try
        Else
            user.is_visitor = False
            user.employee_no = queryOBJ("SSNO")

            'Write to user watch list field
            SyncLock m_oUDFLock
                If Not String.IsNullOrWhiteSpace(sWatchListField) AndAlso
                    Udfs.ContainsKey("WatchListField") Then

                    Dim user_custom_fields As New Hashtable
                    user_custom_fields(Udfs("WatchListField")) = NullToString(queryOBJ(sWatchListField), "")
                    user.htCustomFields = user_custom_fields
                End If
            End SyncLock
        End If

        ' Cardholders get external_data_2 from CompanyReference. An empty reference, or a property
        ' that does not exist, leaves it unset.
        If queryOBJ.ClassPath.Path.Contains("Lnl_Cardholder") Then
            Try
                If Not CompanyReference = "" Then
                    user.external_data_2 = queryOBJ(CompanyReference)
                End If
            Catch ex As Exception

            End Try
        End If

        'Custom fields:
        Dim htUserCustomFields As New Hashtable
        Try
            ' Each m_CustomUserFields entry maps an OnGuard property name to a configured target.
            ' A "(UDF" target stores into htUserCustomFields by numeric key; any other target is
            ' set on UserData by name.
            If Not m_CustomUserFields Is Nothing AndAlso m_CustomUserFields.Count > 0 Then

                For Each osFieldName As String In m_CustomUserFields.Keys()

                    Dim bFieldIsEnabledForSelectedList As Boolean = False
                    Dim sConfigCustomFieldName As String = CStr(m_CustomUserFields(osFieldName))

                    If String.IsNullOrEmpty(osFieldName) OrElse String.IsNullOrEmpty(sConfigCustomFieldName) Then
                        Continue For
                    End If

                    If sConfigCustomFieldName.Contains("(UDF") Then
                        Dim sUDFFieldName As String = ParseUDFText(sConfigCustomFieldName)
                        If Not String.IsNullOrEmpty(sUDFFieldName) Then
                            Dim udfKey As Integer = -1
                            ' Targets whose parsed UDF text is not an integer are skipped without
                            ' logging.
                            If (Integer.TryParse(sUDFFieldName, udfKey)) Then
                                Try
                                    Dim value As Object = NullToString(queryOBJ(osFieldName), "")
                                    Dim udfData = New Ralvaria.Models.UDFData
                                    udfData.Fill(GetUDFType(sUDFFieldName, Nothing, Nothing))
                                    ' For type 4, the value is parsed as a WMI datetime string.
                                    ' SpecifyKind only relabels the kind as Unspecified, so
                                    ' ToString formats the converted clock time. Empty dates are
                                    ' not stored.
                                    If udfData.udf_type = 4 Then 'Date
                                        If Not String.IsNullOrEmpty(value) Then
                                            Dim date_field As Date = ManagementDateTimeConverter.ToDateTime(value)
                                            date_field = DateTime.SpecifyKind(date_field, DateTimeKind.Unspecified)
                                            htUserCustomFields(udfKey) = date_field.ToString
                                        End If
                                    Else 'All other UDF's should be string data
                                        'Check if field's list has custom field mapping enabled
                                        If (m_lstCustomFieldMappingEnabled.Count > 0) AndAlso
                                            m_lstCustomFieldMappingEnabled.Contains(osFieldName) Then
                                            bFieldIsEnabledForSelectedList = True
                                        End If

                                        'Perform value mapping from the source specified by the config
                                        Dim sMapValue As String
                                        ' For list fields with mapping enabled, the raw value is
                                        ' looked up in the property's ValueMap qualifier, and the
                                        ' Values entry at the same index is stored. For example,
                                        ' "2" at ValueMap index 1 yields Values(1); an unmatched
                                        ' value stores "None".
                                        If bFieldIsEnabledForSelectedList Then
                                            Dim pd = queryOBJ.Properties(osFieldName)
                                            Dim values() As Object = pd.Qualifiers("Values").Value
                                            Dim value_map() As Object = pd.Qualifiers("ValueMap").Value
                                            If value_map.Contains(value.ToString()) Then
                                                sMapValue = values.GetValue(Array.IndexOf(value_map, value.ToString()))
                                            Else
                                                sMapValue = "None"
                                            End If
                                        Else
                                            sMapValue = value.ToString()
                                        End If

                                        'send string value to UDF
                                        htUserCustomFields(udfKey) = sMapValue

                                    End If
                                Catch ex As Exception
                                    ' A failure is logged per field and the loop moves on, so one
                                    ' bad property does not stop the others from being mapped.
                                    RaiseLoggedEvent("Failed to set Custom field for user: " & user.external_id & ". " & osFieldName & " field may not exist", LOG_TYPE.WARNING)
                                End Try
                            End If
                        End If
                    Else
                        'Figure out the name of the field the user picked
                        Try
                            SetUserCustomField(GetType(UserData), user, sConfigCustomFieldName, NullToString(queryOBJ(osFieldName), ""))
                        Catch ex As Exception
                            RaiseLoggedEvent("Failed to set Custom field for user: " & user.external_id & ". " & osFieldName & " field may not exist", LOG_TYPE.WARNING)
                        End Try
                    End If
                Next

            End If

            ' Merging happens only when at least one UDF value was produced. On a key clash, the
            ' newly mapped value wins over the watch-list entry. When nothing was produced,
            ' user.htCustomFields is left as it was.
            If (htUserCustomFields.Count > 0) Then
                If user.htCustomFields IsNot Nothing Then
                    For Each oKey In user.htCustomFields.Keys
                        If Not htUserCustomFields.ContainsKey(oKey) Then
                            htUserCustomFields(oKey) = user.htCustomFields(oKey)
                        End If
                    Next
                End If
                user.htCustomFields = htUserCustomFields
            End If


        Catch ex As Exception
            ' This outer handler catches failures outside the per-field handlers, such as errors
            ' while iterating the configuration. The user is still returned with whatever fields
            ' were already set.
            RaiseLoggedEvent("Failed to set Custom field for user: " & user.first_name & " " & user.last_name, LOG_TYPE.WARNING)
        End Try

        Return user

    End Function

#End Region

End Class
