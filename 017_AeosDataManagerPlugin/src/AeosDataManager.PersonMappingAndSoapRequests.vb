' Turns XML nodes returned by the SOAP access-control service into the plugin's data objects, and
' builds the SOAP request envelopes sent to that service. Each mapper function takes one node and
' a namespace manager that must bind the aeosws prefix. It reads child elements by XPath, treats
' missing children as empty strings or -1, and returns Nothing when given a Nothing node. Activity
' and last-zone mapping join against reader, door, user and badge tables that the caller builds
' beforehand, keyed with GetExternalIDPrefix plus the service id. The request builders share
' getSoapRequestBody for the envelope and can add paging.
Imports System.Xml
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports DataManagerBase

Partial Public Class AeosDataManager
    Inherits cBaseDataManager

#Region "Mapping Methods"
    ''' <summary>
    ''' Maps one entrance group node to GroupData and returns Nothing for a Nothing node. The
    ''' external id gets an "EG" prefix, so group 7 becomes "EG7". This matches the external_data_2
    ''' that NedapMapGroupUser writes for entrance group authorisations.
    ''' </summary>
    Private Function NedapMapGroupFromEntranceGroupInfo(ByVal entranceGroupNode As XmlNode,
                                                        ByRef nsManager As XmlNamespaceManager) As GroupData
        Dim grpData = New GroupData
        If entranceGroupNode IsNot Nothing Then
            Dim idNode As XmlNode = entranceGroupNode.SelectSingleNode("aeosws:Id", nsManager)
            Dim nameNode As XmlNode = entranceGroupNode.SelectSingleNode("aeosws:Name", nsManager)
            Dim unitOfAuthTypeNode As XmlNode = entranceGroupNode.SelectSingleNode("aeosws:UnitOfAuthType", nsManager)


            ' Temp Values
            Dim id As String = If(idNode Is Nothing, "", idNode.InnerText)
            Dim Name As String = If(nameNode Is Nothing, "", nameNode.InnerText)
            Dim UnitOfAuthType As String = If(unitOfAuthTypeNode Is Nothing, "", unitOfAuthTypeNode.InnerText)


            ' Missing Id, Name or UnitOfAuthType children become empty strings, so a group with no
            ' Id still gets the external id "EG".
            With grpData
                ' Set External ID
                .external_id = "EG" & id

                ' Set Group Details
                .name = Name

                ' Set External Data
                .external_data = UnitOfAuthType
                ' external_data_2 keeps the unprefixed id next to the prefixed external id, and
                ' external_data holds the UnitOfAuthType text.
                .external_data_2 = id

            End With
        Else
            Return Nothing
        End If

        Return grpData

    End Function
    ''' <summary>
    ''' Copies a person's free field values onto a UserData using a mapping table. The table's keys
    ''' are free field names. Each value either names a custom field index, when it contains "(UDF",
    ''' or names a public field of UserData that is set by reflection.
    ''' </summary>
    Private Sub SetUDFsForUser(ByRef ud As UserData, htTypeFields As Hashtable, FreeFields As XmlNodeList, nsManager As XmlNamespaceManager)
        ' Unless both the free field list and the mapping table have entries, nothing happens and
        ' htCustomFields keeps its old value. Otherwise htCustomFields is replaced by a fresh
        ' table holding only what this call finds.
        If FreeFields IsNot Nothing AndAlso FreeFields.Count > 0 AndAlso htTypeFields IsNot Nothing AndAlso htTypeFields.Count > 0 Then
            Dim udfs As New Hashtable
            Dim userDataType As Type = GetType(UserData)
            ' Every mapping is checked against every free field, so the work grows with the
            ' product of the two counts. Mappings with a blank name or blank target are skipped.
            For Each fieldname As String In htTypeFields.Keys

                If Not String.IsNullOrWhiteSpace(fieldname) Then

                    Dim fieldvalue As String = htTypeFields.Item(fieldname)

                    If Not String.IsNullOrWhiteSpace(fieldvalue) Then
                        For Each freeField As XmlNode In FreeFields
                            ' A free field with no Name child gets an empty name, and it never
                            ' matches, because blank mapping keys are skipped above.
                            Dim name = If(freeField.SelectSingleNode("aeosws:Name", nsManager) IsNot Nothing, freeField.SelectSingleNode("aeosws:Name", nsManager).InnerText, "")
                            Dim value = If(freeField.SelectSingleNode("aeosws:value", nsManager) IsNot Nothing, freeField.SelectSingleNode("aeosws:value", nsManager).InnerText, "")
                            If name = fieldname Then
                                ' For targets without "(UDF", the Else branch sets the named
                                ' UserData field directly, even to an empty string. The mapping
                                ' value must therefore spell a public field of UserData exactly.
                                If fieldvalue.Contains("(UDF") Then
                                    ' ParseUDFText pulls the index text out of the mapping value.
                                    ' Integer.TryParse writes 0 when that text is not a number, so
                                    ' such an entry is stored under key 0.
                                    Dim UDFValue As String = ParseUDFText(fieldvalue)
                                    If Not String.IsNullOrEmpty(UDFValue) Then
                                        Dim UDFIndex As Integer = -1
                                        Integer.TryParse(UDFValue, UDFIndex)
                                        If value IsNot Nothing AndAlso Not String.IsNullOrEmpty(NullToString(value, "")) Then
                                            ' Keys are boxed Integers. A later free field with the
                                            ' same name overwrites an earlier entry, and empty
                                            ' values are not stored at all.
                                            udfs(UDFIndex) = value
                                        End If
                                    End If
                                Else
                                    ' It is an actual field on UserData Object
                                    userDataType.GetField(fieldvalue).SetValue(ud, value)
                                End If


                            End If
                        Next
                    End If

                End If
            Next
            ud.htCustomFields = udfs
        End If
    End Sub
    ''' <summary>
    ''' Builds a UserData from a person node and returns Nothing for a Nothing node. Names,
    ''' personnel number and arrival and leave dates are copied as text. The carrier type decides
    ''' the visitor flag and which free field mapping table feeds SetUDFsForUser. Contact person
    ''' data is read only when m_bPullContactPersonsForUsers is set.
    ''' </summary>
    Private Function NedapMapUser(ByVal personNode As XmlNode,
                                  ByRef nsManager As XmlNamespaceManager) As UserData
        Dim usrData = New UserData
        If personNode IsNot Nothing Then
            Dim idNode As XmlNode = personNode.SelectSingleNode("aeosws:Id", nsManager)
            Dim lastNameNode As XmlNode = personNode.SelectSingleNode("aeosws:LastName", nsManager)
            Dim firstNameNode As XmlNode = personNode.SelectSingleNode("aeosws:FirstName", nsManager)
            Dim middleNameNode As XmlNode = personNode.SelectSingleNode("aeosws:MiddleName", nsManager)
            Dim personnelNoNode As XmlNode = personNode.SelectSingleNode("aeosws:PersonnelNo", nsManager)
            Dim carrierTypeNode As XmlNode = personNode.SelectSingleNode("aeosws:CarrierType", nsManager)
            Dim arrivalDateTimeNode As XmlNode = personNode.SelectSingleNode("aeosws:ArrivalDateTime", nsManager)
            Dim leaveDateTimeNode As XmlNode = personNode.SelectSingleNode("aeosws:LeaveDateTime", nsManager)
            ' All Freefield children are collected once here and passed to SetUDFsForUser below.
            Dim freeFieldNodes As XmlNodeList = personNode.SelectNodes("aeosws:Freefield", nsManager)

            ' Temp Values
            Dim Id As String = If(idNode Is Nothing, "", idNode.InnerText)
            Dim LastName As String = If(lastNameNode Is Nothing, "", lastNameNode.InnerText)
            Dim FirstName As String = If(firstNameNode Is Nothing, "", firstNameNode.InnerText)
            Dim MiddleName As String = If(middleNameNode Is Nothing, "", middleNameNode.InnerText)
            Dim PersonnelNo As String = If(personnelNoNode Is Nothing, "", personnelNoNode.InnerText)
            Dim CarrierType As String = If(carrierTypeNode Is Nothing, "", carrierTypeNode.InnerText)
            Dim ArrivalDateTime As String = If(arrivalDateTimeNode Is Nothing, "", arrivalDateTimeNode.InnerText)
            Dim LeaveDateTime As String = If(leaveDateTimeNode Is Nothing, "", leaveDateTimeNode.InnerText)


            With usrData
                ' Set External ID
                .external_id = Id

                ' Set External Data
                If m_bPullContactPersonsForUsers Then
                    '<aeosws:ContactPersonId>11190</aeosws:ContactPersonId>
                    Dim contactPerson As XmlNode = personNode.SelectSingleNode("aeosws:ContactPersonId", nsManager)
                    Dim contactPersonValue As String = If(contactPerson Is Nothing, "", contactPerson.InnerText)
                    ' watch_list_id reuses the person's own id as an integer, and host_id takes
                    ' the contact person's id. CInt throws on non-numeric text, and nothing in
                    ' this method catches it, so the exception goes to the caller.
                    .watch_list_id = CInt(.external_id)
                    ' An empty ContactPersonId leaves host_id at its default rather than
                    ' converting an empty string.
                    If Not String.IsNullOrEmpty(contactPersonValue) Then
                        .host_id = CInt(contactPersonValue)
                    End If
                End If

                ' Set User Details
                .last_name = LastName
                .first_name = FirstName
                .mi = MiddleName
                .employee_no = PersonnelNo
                If ArrivalDateTime IsNot Nothing Then
                    ' The custom format keeps up to seven fraction digits but drops trailing
                    ' zeros, so a fraction of .4350000 prints as .435, and a whole second prints
                    ' with no fraction and no dot. NullToDate decides what an empty date text
                    ' becomes.
                    .start_date = NullToDate(ArrivalDateTime).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF")
                End If
                If LeaveDateTime IsNot Nothing Then
                    .end_date = NullToDate(LeaveDateTime).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF")
                End If

                'UDFS - This will be Free Fields and need to be mapped to the udfs hashtable - which maps a custom field ID to a value
                Dim udfs As New Hashtable

                ' CarrierType picks the mapping table. "Visitor" uses m_htVisitorFields and sets
                ' is_visitor, while "Employee" uses m_htEmployeeFields. Every other value,
                ' including the empty string from a missing node, falls to m_htContractorFields.
                ' The comparison is case-sensitive.
                If CarrierType = "Visitor" Then
                    .is_visitor = True
                    SetUDFsForUser(usrData, m_htVisitorFields, freeFieldNodes, nsManager)
                ElseIf CarrierType = "Employee" Then
                    .is_visitor = False
                    SetUDFsForUser(usrData, m_htEmployeeFields, freeFieldNodes, nsManager)
                Else
                    .is_visitor = False
                    SetUDFsForUser(usrData, m_htContractorFields, freeFieldNodes, nsManager)
                End If

            End With
        Else
            Return Nothing
        End If

        Return usrData

    End Function
    ''' <summary>
    ''' Decodes the Picture child of an image node into bytes only when its Type is exactly "Photo"
    ''' and the Picture text is not empty. Any other type, an empty picture or a Nothing node gives
    ''' Nothing. Any exception is logged and also gives Nothing, so callers cannot tell a failed
    ''' decode from a non-photo.
    ''' </summary>
    Private Function NedapMapPicture(ByVal imageNode As XmlNode,
                                          ByRef nsManager As XmlNamespaceManager) As PictureData
        Dim pictureResult = New PictureData
        If imageNode IsNot Nothing Then
            Try
                Dim idNode As XmlNode = imageNode.SelectSingleNode("aeosws:Id", nsManager)
                Dim typeNode As XmlNode = imageNode.SelectSingleNode("aeosws:Type", nsManager)
                Dim pictureNode As XmlNode = imageNode.SelectSingleNode("aeosws:Picture", nsManager)
                Dim CreationDateNode As XmlNode = imageNode.SelectSingleNode("aeosws:CreationDate", nsManager)


                ' Temp Values
                Dim id As String = If(idNode Is Nothing, "", idNode.InnerText)
                Dim type As String = If(typeNode Is Nothing, "", typeNode.InnerText)
                Dim nodePicture As String = If(pictureNode Is Nothing, "", pictureNode.InnerText)
                Dim creationDate As String = If(CreationDateNode Is Nothing, "", CreationDateNode.InnerText)


                If type = "Photo" AndAlso Not (String.IsNullOrEmpty(nodePicture)) Then
                    pictureResult.external_id = id
                    ' Convert.FromBase64String throws FormatException on text that is not valid
                    ' Base64, and that exception lands in the Catch below.
                    pictureResult.picture = Convert.FromBase64String(nodePicture)

                Else
                    Return Nothing
                End If
            Catch ex As Exception
                RaiseLoggedEvent("Error in NedapMapPicture: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
                Return Nothing
            End Try
        Else
            Return Nothing
        End If

        Return pictureResult

    End Function
    ''' <summary>
    ''' Builds the user-to-group relationship rows for one authorisation profile. It makes one row
    ''' for each enabled TemplateAuthorisation and one for each enabled EntranceGroupAuthorisation
    ''' under AuthorisationOnline. A profile without AuthorisationOnline yields an empty list, while
    ''' a Nothing node or any exception yields Nothing, so callers must tell the two apart.
    ''' </summary>
    Private Function NedapMapGroupUser(ByVal profileNode As XmlNode,
                                  ByRef nsManager As XmlNamespaceManager) As List(Of GroupUserData)
        'This is the user-->group relationships table

        Dim groupUsersList As New List(Of GroupUserData)
        If profileNode IsNot Nothing Then
            Try
                Dim carrierIdNode As XmlNode = profileNode.SelectSingleNode("aeosws:CarrierId", nsManager)
                ' A missing CarrierId becomes -1 and ends up in every external id this profile
                ' produces. Non-numeric text throws and is caught below.
                Dim carrierId As Integer = Integer.Parse(If(carrierIdNode Is Nothing, -1, carrierIdNode.InnerText))
                Dim AuthOnlineNode As XmlNode = profileNode.SelectSingleNode("aeosws:AuthorisationOnline", nsManager)
                If AuthOnlineNode IsNot Nothing Then

                    'SECTION:  Template Authorization utilising timespans for ruleID=1 through ruleId=x
                    Dim tmplateAuthNodeList As XmlNodeList = AuthOnlineNode.SelectNodes("aeosws:TemplateAuthorisation", nsManager)
                    If tmplateAuthNodeList IsNot Nothing Then
                        For Each tempAuth As XmlNode In tmplateAuthNodeList
                            Dim enabledNode As XmlNode = tempAuth.SelectSingleNode("aeosws:Enabled", nsManager)
                            ' Disabled entries and entries without an Enabled child are skipped.
                            ' CBool accepts "true" or "false" text, and text it cannot convert
                            ' throws into the Catch.
                            If CBool(If(enabledNode Is Nothing, False, enabledNode.InnerText)) Then
                                Dim tmplAuthIDNode As XmlNode = tempAuth.SelectSingleNode("aeosws:Id", nsManager)
                                Dim tmplateIdNode As XmlNode = tempAuth.SelectSingleNode("aeosws:TemplateId", nsManager)
                                Dim ruleIdSpecifiedNode As XmlNode = tempAuth.SelectSingleNode("aeosws:RuleIdSpecified", nsManager)
                                Dim ruleIdNode As XmlNode = tempAuth.SelectSingleNode("aeosws:RuleId", nsManager)
                                Dim DateFromNode As XmlNode = tempAuth.SelectSingleNode("aeosws:DateFrom", nsManager)
                                Dim DateUntilNode As XmlNode = tempAuth.SelectSingleNode("aeosws:DateUntil", nsManager)

                                Dim tmplAuthID As String = If(tmplAuthIDNode Is Nothing, "", tmplAuthIDNode.InnerText)
                                Dim templateId As String = If(tmplateIdNode Is Nothing, "", tmplateIdNode.InnerText)
                                Dim ruleIdSpecified As Boolean = CBool(If(ruleIdSpecifiedNode Is Nothing, False, ruleIdSpecifiedNode.InnerText))
                                Dim ruleId As String = If(ruleIdNode Is Nothing, "", ruleIdNode.InnerText)
                                Dim DateFrom As String = If(DateFromNode Is Nothing, "", DateFromNode.InnerText)
                                Dim DateUntil As String = If(DateUntilNode Is Nothing, "", DateUntilNode.InnerText)

                                Dim usrGrpData As New GroupUserData
                                ' The external id joins template, rule and carrier. For example,
                                ' TemplateId 12, RuleId 3 and CarrierId 4501 give "T12_3_4501",
                                ' and a missing RuleId gives "T12__4501". external_data_2 carries
                                ' "T12" as the group key, and the "T" prefix keeps template keys
                                ' apart from "EG" entrance group keys.
                                With usrGrpData

                                    ' Set External ID
                                    .external_id = "T" & templateId & "_" & ruleId & "_" & carrierId

                                    ' Set APS ID - not using this field for relationships
                                    .external_data = carrierId
                                    .external_data_2 = "T" & templateId

                                    ' Set Activation Date
                                    If DateFrom IsNot Nothing Then
                                        ' The validity window comes from DateFrom and DateUntil in
                                        ' the same text format used for user dates. Entrance group
                                        ' rows below get no dates.
                                        .activation_date = NullToDate(DateFrom).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF")
                                    End If

                                    ' Set Expiration Date
                                    If DateUntil IsNot Nothing Then
                                        .expiration_date = NullToDate(DateUntil).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF")
                                    End If

                                    groupUsersList.Add(usrGrpData)
                                End With
                            End If
                        Next
                    End If


                    'SECTION:  EntranceGroup Authorization
                    Dim entGrpAuthNodeList As XmlNodeList = AuthOnlineNode.SelectNodes("aeosws:EntranceGroupAuthorisation", nsManager)
                    If entGrpAuthNodeList IsNot Nothing Then
                        For Each entGrpAuth As XmlNode In entGrpAuthNodeList
                            If entGrpAuth IsNot Nothing Then
                                Dim enabledNode As XmlNode = entGrpAuth.SelectSingleNode("aeosws:Enabled", nsManager)
                                If CBool(If(enabledNode Is Nothing, False, enabledNode.InnerText)) Then
                                    Dim entGrpAuthIdNode As XmlNode = entGrpAuth.SelectSingleNode("aeosws:Id", nsManager)
                                    Dim entGrpIdNode As XmlNode = entGrpAuth.SelectSingleNode("aeosws:EntranceGroupId", nsManager)
                                    Dim ruleIdNode As XmlNode = entGrpAuth.SelectSingleNode("aeosws:RuleId", nsManager)

                                    Dim entGrpAuthId As String = If(entGrpAuthIdNode Is Nothing, "", entGrpAuthIdNode.InnerText)
                                    Dim entGrpId As String = If(entGrpIdNode Is Nothing, "", entGrpIdNode.InnerText)
                                    Dim ruleId As String = If(ruleIdNode Is Nothing, "", ruleIdNode.InnerText)
                                    Dim usrGrpData As New GroupUserData
                                    ' Entrance group rows use the same id scheme with an "EG"
                                    ' prefix. EntranceGroupId 7, RuleId 2 and CarrierId 4501 give
                                    ' "EG7_2_4501". Their external_data_2 of "EG7" equals the
                                    ' external id that NedapMapGroupFromEntranceGroupInfo gives
                                    ' group 7.
                                    With usrGrpData

                                        ' Set External ID
                                        .external_id = "EG" & entGrpId & "_" & ruleId & "_" & carrierId

                                        ' Set APS ID - not using this field for relationships
                                        .external_data = carrierId
                                        .external_data_2 = "EG" & entGrpId

                                        groupUsersList.Add(usrGrpData)
                                    End With

                                End If
                            End If
                        Next
                    End If

                End If
            Catch ex As Exception
                RaiseLoggedEvent("Error in NedapMapGroupUser: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
                ' Any failure discards all rows already collected for this profile, not only the
                ' entry that failed.
                Return Nothing
            End Try
        Else
            Return Nothing
        End If

        Return groupUsersList

    End Function
    ''' <summary>
    ''' Maps one identifier node to BadgeData for the given user id and returns Nothing for a
    ''' Nothing node. The identifier type text is kept in external_data_2 and looked up in
    ''' htBadgeTypes to fill the badge type id and name. A type with no entry leaves both unset, and
    ''' a blocked identifier gets invalid set to "BLOCKED".
    ''' </summary>
    Private Function NedapMapBadge(ByVal identifierNode As XmlNode,
                                   htBadgeTypes As Hashtable,
                                    userId As Long,
                                  ByRef nsManager As XmlNamespaceManager) As BadgeData

        Dim badgeResult = New BadgeData
        If identifierNode IsNot Nothing Then
            Dim idNode As XmlNode = identifierNode.SelectSingleNode("./aeosws:Id", nsManager)
            Dim badgeNo As XmlNode = identifierNode.SelectSingleNode("./aeosws:BadgeNumber", nsManager)
            Dim identifierType As XmlNode = identifierNode.SelectSingleNode("./aeosws:IdentifierType", nsManager)
            Dim blocked As XmlNode = identifierNode.SelectSingleNode("./aeosws:Blocked", nsManager)
            Dim status As XmlNode = identifierNode.SelectSingleNode("./aeosws:Status", nsManager)

            ' Temp Values
            Dim id As String = If(idNode Is Nothing, "", idNode.InnerText)
            Dim badgeNumber As String = If(badgeNo Is Nothing, "", badgeNo.InnerText)
            Dim identifierTypeVal As String = If(identifierType Is Nothing, "", identifierType.InnerText)
            ' Boolean.Parse accepts "true" or "false" in any case, and other text throws.
            ' Integer.Parse likewise throws on non-numeric Status text, while a missing Status
            ' becomes -1. This method has no Try, so these exceptions reach the caller.
            Dim blockedVal As Boolean = Boolean.Parse(If(blocked Is Nothing, False, blocked.InnerText))
            Dim statusVal As Integer = Integer.Parse(If(status Is Nothing, -1, status.InnerText))

            'BADGE TYPES
            '    BADGE
            '    BCFB - seems to be an early version of BCGI
            '    BCGI - Biosmart codes
            '    RA - Remote access (Desktop or other Remote software)

            With badgeResult

                ' Set External ID
                .external_id = id

                ' Set External Data
                .external_data = userId.ToString

                'Set User ID
                .user_id = userId

                ' Set User Details
                .badge_no = badgeNumber

                ' Temp store identifier type
                .external_data_2 = identifierTypeVal

                ' A default Hashtable compares string keys case-sensitively, so the table keys
                ' must match the identifier type text exactly.
                If htBadgeTypes.ContainsKey(identifierTypeVal) Then
                    Dim bt As BadgeTypeData = htBadgeTypes(identifierTypeVal)
                    .badge_type_id = bt.id
                    .badge_type_name = bt.name
                End If

                'APS 3.5 and prior will not allow user login if an invalid field contains anything besides blank.  Also will not allow user login if enumerated badge type is not valid.
                'Desktop software sets invalid = BLOCKED if user blocked.
                If blockedVal = True Then
                    ' An identifier that is not blocked leaves invalid at the value BadgeData
                    ' starts with.
                    .invalid = "BLOCKED"
                End If


            End With
        Else
            Return Nothing
        End If

        Return badgeResult

    End Function
    ''' <summary>
    ''' Turns one event node into BadgeActivityData, filled in from three lookups the caller
    ''' supplies. The readers table gives reader, door and zones, htUsers gives the user id and
    ''' display name, and htBadges gives the badge number and id. Each lookup is skipped when its
    ''' source is Nothing or has no match, which leaves those fields at their defaults.
    ''' </summary>
    Private Function NedapMapActivity(ByVal eventNode As XmlNode,
                                      ByRef nsManager As XmlNamespaceManager,
                                      dtReaders As DataTable,
                                      htUsers As Hashtable,
                                      htBadges As Hashtable) As BadgeActivityData

        Dim activity = New BadgeActivityData
        If eventNode IsNot Nothing Then
            Dim idNode As XmlNode = eventNode.SelectSingleNode("./aeosws:Id", nsManager)
            Dim dateTimeNode As XmlNode = eventNode.SelectSingleNode("./aeosws:DateTime", nsManager)
            Dim eventTypeIdNode As XmlNode = eventNode.SelectSingleNode("./aeosws:EventTypeId", nsManager)
            Dim accPoinIdNode As XmlNode = eventNode.SelectSingleNode("./aeosws:AccesspointId", nsManager)
            Dim carrierIdNode As XmlNode = eventNode.SelectSingleNode("./aeosws:CarrierId", nsManager)
            Dim IdentifierIdNode As XmlNode = eventNode.SelectSingleNode("./aeosws:IdentifierId", nsManager)


            ' Accesspoint ID is the Entrance ID for Visits/Scans

            ' Temp Values
            Dim id As String = If(idNode Is Nothing, "", idNode.InnerText)
            Dim TimeStamp As String = If(dateTimeNode Is Nothing, "", dateTimeNode.InnerText)
            ' Integer.Parse throws on non-numeric EventTypeId text, and nothing in this method
            ' catches it. A missing node becomes -1.
            Dim EventTypeId As Integer = Integer.Parse(If(eventTypeIdNode Is Nothing, -1, eventTypeIdNode.InnerText))
            Dim AccessPointId As String = If(accPoinIdNode Is Nothing, "", accPoinIdNode.InnerText)
            Dim CarrierId As String = If(carrierIdNode Is Nothing, "", carrierIdNode.InnerText)
            Dim IdentifierId As String = If(IdentifierIdNode Is Nothing, "", IdentifierIdNode.InnerText)

            ' An event without an access point is dropped by returning Nothing before any field is
            ' set.
            If String.IsNullOrEmpty(AccessPointId) Then
                Return Nothing
            End If

            ' Set External ID
            activity.external_id = id

            'dateTimeNode.InnerText = 2024-01-18T19:52:36.435
            activity.timestamp = NullToDate(TimeStamp)

            ' Activities for Visits/Scans
            If EventTypeId = EventType.BadgeAccessEvent Then
                ' Only BadgeAccessEvent sets entry_granted, and other event types leave it at its
                ' default.
                activity.entry_granted = True
            End If

            Dim drReader() As DataRow
            ' Readers are matched on the prefixed access point id, first against exitReader and
            ' then against entryReader. Only the first matching row is used. Single quotes are
            ' doubled so the value stays one literal inside the DataTable.Select filter.
            If dtReaders IsNot Nothing Then
                ' Set Reader ID , Name
                ' Set the Rest off by Reader
                Dim strSelect As String = "exitReader = '" & (GetExternalIDPrefix() & AccessPointId).Replace("'", "''") & "'"
                drReader = dtReaders.Select(strSelect)
                If drReader.Length > 0 Then
                    ' On an exit match, zone_2 fills the start fields and zone_1 the end fields,
                    ' and the entry branch below swaps them. -1 and the empty string are passed as
                    ' fallbacks to NullToInteger and NullToString.
                    activity.reader_id = NullToInteger(drReader(0)("exitReaderId"), -1)
                    activity.reader_name = NullToString(drReader(0)("exitReaderName"), "")
                    activity.door_id = NullToInteger(drReader(0)("doorId"), -1)
                    activity.zone_start_id = NullToInteger(drReader(0)("zone_2_id"), -1)
                    activity.zone_end_id = NullToInteger(drReader(0)("zone_1_id"), -1)
                    activity.zone_start_name = NullToString(drReader(0)("zone_2_name"), "")
                    activity.zone_end_name = NullToString(drReader(0)("zone_1_name"), "")
                Else
                    strSelect = "entryReader = '" & (GetExternalIDPrefix() & AccessPointId).Replace("'", "''") & "'"
                    drReader = dtReaders.Select(strSelect)
                    If drReader.Length > 0 Then
                        activity.reader_id = NullToInteger(drReader(0)("entryReaderId"), -1)
                        activity.reader_name = NullToString(drReader(0)("entryReaderName"), "")
                        activity.door_id = NullToInteger(drReader(0)("doorId"), -1)
                        activity.zone_start_id = NullToInteger(drReader(0)("zone_1_id"), -1)
                        activity.zone_end_id = NullToInteger(drReader(0)("zone_2_id"), -1)
                        activity.zone_start_name = NullToString(drReader(0)("zone_1_name"), "")
                        activity.zone_end_name = NullToString(drReader(0)("zone_2_name"), "")
                    End If
                End If

            Else
                ' Without a readers table, the event gets no reader, door or zone data, and only a
                ' warning is logged.
                RaiseLoggedEvent("Cannot map reader!!", LOG_TYPE.WARNING)
            End If

            If htUsers IsNot Nothing Then
                ' Users are keyed by GetExternalIDPrefix plus CarrierId, so htUsers must be filled
                ' using the same prefix. The display name is built as "Last, First".
                If htUsers.ContainsKey(GetExternalIDPrefix() & CarrierId) Then
                    Dim usrData As New UserData
                    usrData = htUsers(GetExternalIDPrefix() & CarrierId)
                    activity.user_id = usrData.id
                    activity.user_name = usrData.last_name & ", " & usrData.first_name
                End If
            End If

            If htBadges IsNot Nothing Then
                ' Badges are keyed by GetExternalIDPrefix plus IdentifierId, using the same prefix
                ' as the user lookup.
                If htBadges.ContainsKey(GetExternalIDPrefix() & IdentifierId) Then
                    Dim badgeInfo As New BadgeData
                    badgeInfo = htBadges(GetExternalIDPrefix() & IdentifierId)
                    activity.badge_no = badgeInfo.badge_no
                    activity.badge_id = badgeInfo.id
                End If
            End If

        Else
            Return Nothing
        End If
        Return activity

    End Function
    ''' <summary>
    ''' Builds a last-known-location record for one carrier presence node. The zone comes from
    ''' entranceZoneId, and the reader comes from the door whose name equals EntranceName, chosen by
    ''' direction. The timestamp is converted to UTC. When a reader is found, the timestamps are
    ''' recomputed using that reader's timezone_info column.
    ''' </summary>
    Private Function NedapMapUserLastZone(ByVal carrierPresence As XmlNode, ByRef nsManager As XmlNamespaceManager,
                                          entranceZoneId As String, dtDoors As DataTable, dtReaders As DataTable) As UserLastZoneData

        Dim userLoc As New UserLastZoneData
        If carrierPresence IsNot Nothing Then
            Dim carrierIdNode As XmlNode = carrierPresence.SelectSingleNode("./aeosws:CarrierId", nsManager)
            Dim timestampNode As XmlNode = carrierPresence.SelectSingleNode("./aeosws:Timestamp", nsManager)
            Dim entranceNameNode As XmlNode = carrierPresence.SelectSingleNode("./aeosws:EntranceName", nsManager)
            Dim directionNode As XmlNode = carrierPresence.SelectSingleNode("./aeosws:Direction", nsManager)

            ' Temp Values
            Dim carrierId As String = If(carrierIdNode Is Nothing, "", carrierIdNode.InnerText)
            Dim timestamp As String = If(timestampNode Is Nothing, "", timestampNode.InnerText)
            Dim entranceName As String = If(entranceNameNode Is Nothing, "", entranceNameNode.InnerText)
            Dim direction As String = If(directionNode Is Nothing, "", directionNode.InnerText)

            ' Set External ID
            userLoc.external_id = GetExternalIDPrefix() & carrierId
            ' DateTime.Parse throws on a missing or unparseable Timestamp, and nothing here
            ' catches it.
            Dim dtCurrZoneTimestamp As DateTime = DateTime.Parse(timestamp)

            ' Convert to UTC - the timestamp for entrances comes back in local time.
            dtCurrZoneTimestamp = dtCurrZoneTimestamp.ToUniversalTime
            ' ToUniversalTime treats the parsed value as machine-local time unless the text
            ' carried its own zone. The Kind is then reset to Unspecified, so the stored value
            ' carries no zone marker.
            dtCurrZoneTimestamp = DateTime.SpecifyKind(dtCurrZoneTimestamp, DateTimeKind.Unspecified)

            ' Set Last Seen Site
            userLoc.current_zone_timestamp = dtCurrZoneTimestamp
            userLoc.last_seen_timestamp = dtCurrZoneTimestamp
            ' CInt throws when entranceZoneId is empty or not numeric, so the caller must pass a
            ' numeric zone id.
            userLoc.current_zone_id = CInt(entranceZoneId)

            Dim drDoor() As DataRow
            If dtDoors IsNot Nothing Then
                ' Set Last Seen Reader
                drDoor = dtDoors.Select("name='" & entranceName.Replace("'", "''") & "'") 'first business rule in aeos.sql file denotes door name is ('in'+'door name') or ('out'+'door name')  i.e. 'InMainOffice'

                ' Only the first door row with that name is used. Direction "Out" takes the door's
                ' exit reader, and anything else, including a missing Direction, takes the entry
                ' reader. A reader id of 0 or less, including the -1 fallback, leaves
                ' last_seen_reader_id unset.
                If drDoor.Count > 0 Then
                    If direction = "Out" Then
                        Dim readerId As Integer = NullToInteger(drDoor(0)("external_exit_reader_id"), -1)
                        If readerId > 0 Then
                            userLoc.last_seen_reader_id = readerId
                        End If

                    Else
                        Dim readerId As Integer = NullToInteger(drDoor(0)("external_entry_reader_id"), -1)
                        If readerId > 0 Then
                            userLoc.last_seen_reader_id = readerId
                        End If

                    End If
                End If
            End If

            If userLoc.last_seen_reader_id > 0 Then

                ' Calculate UTC timestamp if given the AEOS Timezone of the reader.
                Dim dtConvertedEventTime As DateTime = dtCurrZoneTimestamp

                Dim cnvrtTimeZone As String = ""
                ' The reader is looked up by its numeric id, so this filter needs no quoting.
                Dim strSelect As String = "id=" & userLoc.last_seen_reader_id

                Dim drReader() As DataRow = dtReaders.Select(strSelect)
                If drReader.Count > 0 Then
                    cnvrtTimeZone = NullToString(drReader(0)("timezone_info"), "")
                    If String.IsNullOrEmpty(cnvrtTimeZone) Then
                        ' An empty timezone_info falls back to the machine's local zone id. An id
                        ' that FindSystemTimeZoneById cannot find throws
                        ' TimeZoneNotFoundException, which is not caught here.
                        cnvrtTimeZone = TimeZoneInfo.Local.Id
                    End If

                    Dim tz As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(cnvrtTimeZone)
                    ' GetUtcOffset reads an Unspecified value as a time in the reader's zone.
                    ' DateTimeOffset.DateTime then returns the clock value without applying that
                    ' offset. ToUniversalTime converts that value using the machine's local zone,
                    ' because its Kind is Unspecified.
                    Dim dtTS As New DateTimeOffset(dtConvertedEventTime, tz.GetUtcOffset(dtConvertedEventTime))
                    dtConvertedEventTime = dtTS.DateTime.ToUniversalTime

                    ' Set Last Seen Zone
                    userLoc.current_zone_timestamp = dtConvertedEventTime
                    userLoc.last_seen_timestamp = dtConvertedEventTime
                End If
            End If

        Else
            Return Nothing
        End If

        Return userLoc

    End Function
#End Region

    ''' <summary>
    ''' Serialises a SOAP envelope whose body holds a chain of up to three nested elements in the
    ''' service schema namespace. For example, ("PersonSearchInfo", "PersonInfo", "Id", "42") gives
    ''' Body/PersonSearchInfo/PersonInfo/Id with the text 42. Inner text goes on the third element
    ''' when one is given and on the first when there is no second; it is dropped when exactly two
    ''' are given. With no first element, the body stays empty and no paging is added.
    ''' </summary>
    Private Function getSoapRequestXml(Optional ByVal element1 As String = Nothing, Optional ByVal element2 As String = Nothing, Optional ByVal element3 As String = Nothing, Optional ByVal innerText As String = Nothing, Optional startRecordNumber As Integer = -1, Optional pageSize As Integer = 1000) As String
        Dim xmlDoc As New XmlDocument
        Dim soapNode1 As XmlElement
        Dim soapNode2 As XmlElement
        Dim soapNode3 As XmlElement
        Dim soapBody As XmlElement

        ' getSoapRequestBody gets the freshly created empty document, since an XmlDocument accepts
        ' only one root element.
        soapBody = getSoapRequestBody(xmlDoc)

        If element1 IsNot Nothing Then
            ' CreateElement with a namespace and no prefix makes the element declare that
            ' namespace as its default. Children created the same way inherit it without repeating
            ' the declaration.
            soapNode1 = xmlDoc.CreateElement(element1, "http://www.nedap.com/aeosws/schema")
            soapBody.AppendChild(soapNode1)

            If element2 IsNot Nothing Then
                soapNode2 = xmlDoc.CreateElement(element2, "http://www.nedap.com/aeosws/schema")
                soapNode1.AppendChild(soapNode2)

                If element3 IsNot Nothing Then
                    soapNode3 = xmlDoc.CreateElement(element3, "http://www.nedap.com/aeosws/schema")
                    If innerText IsNot Nothing Then
                        soapNode3.InnerText = innerText
                    End If
                    soapNode2.AppendChild(soapNode3)
                End If
            Else
                If innerText IsNot Nothing Then
                    soapNode1.InnerText = innerText
                End If
            End If
            ' Paging is attached to the outermost element, and only when startRecordNumber is 0 or
            ' more. The default of -1 leaves it out, and pageSize defaults to 1000.
            If startRecordNumber > -1 Then
                addPaginationToSoapRequest(xmlDoc, soapNode1, startRecordNumber, pageSize)
            End If
        End If

        Dim requestXml As String = xmlDoc.OuterXml
        ' The full request text is logged only when m_bDebugData is set.
        If m_bDebugData Then
            RaiseLoggedEvent("Request:  " & Environment.NewLine & requestXml, LOG_TYPE.VERBOSE)
        End If
        Return requestXml

    End Function
    ''' <summary>
    ''' Adds the s:Envelope root to the given document and an s:Body under it, then returns the Body
    ''' so callers append their request element there. The document must be empty, because appending
    ''' a second root element makes AppendChild throw.
    ''' </summary>
    Private Function getSoapRequestBody(ByRef soapRequestXml As XmlDocument) As XmlElement
        Dim soapRoot As XmlElement = soapRequestXml.CreateElement("s", "Envelope", "http://schemas.xmlsoap.org/soap/envelope/")
        soapRequestXml.AppendChild(soapRoot)
        Dim soapBody As XmlElement = soapRequestXml.CreateElement("s", "Body", "http://schemas.xmlsoap.org/soap/envelope/")
        ' The xsi and xsd prefixes are declared as attributes on Body, so they are in scope for
        ' any request content added under it.
        soapBody.SetAttribute("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
        soapBody.SetAttribute("xmlns:xsd", "http://www.w3.org/2001/XMLSchema")

        soapRoot.AppendChild(soapBody)
        Return soapBody

    End Function
    ''' <summary>
    ''' Builds the person search request, an empty PersonInfo inside PersonSearchInfo. Paging is
    ''' added to PersonSearchInfo only when m_bEnableUserPaging is set. Its defaults are record 0
    ''' and 50 per page, unlike the -1 and 1000 defaults of getSoapRequestXml.
    ''' </summary>
    Private Function getSoapRequestXmlForUser(Optional startRecordNumber As Integer = 0, Optional pageSize As Integer = 50) As String
        Dim xmlDoc As New XmlDocument
        Dim soapBody As XmlElement

        soapBody = getSoapRequestBody(xmlDoc)

        Dim soapNodePersonSearchInfo As XmlElement
        Dim soapNodePersonInfo As XmlElement

        soapNodePersonSearchInfo = xmlDoc.CreateElement("PersonSearchInfo", "http://www.nedap.com/aeosws/schema")
        soapBody.AppendChild(soapNodePersonSearchInfo)
        soapNodePersonInfo = xmlDoc.CreateElement("PersonInfo", "http://www.nedap.com/aeosws/schema")
        soapNodePersonSearchInfo.AppendChild(soapNodePersonInfo)
        If m_bEnableUserPaging Then
            addPaginationToSoapRequest(xmlDoc, soapNodePersonSearchInfo, startRecordNumber, pageSize)
        End If

        Dim requestXml As String = xmlDoc.OuterXml
        If m_bDebugData Then
            RaiseLoggedEvent("Request:  " & Environment.NewLine & requestXml, LOG_TYPE.VERBOSE)
        End If
        Return requestXml

    End Function


End Class
