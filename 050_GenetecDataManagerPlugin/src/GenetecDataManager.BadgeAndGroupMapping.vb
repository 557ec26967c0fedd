' Maps Genetec SDK credentials, access rules and cardholder groups into the application's badge,
' group-reader, group-user and last-zone records, and resolves configured custom event names to
' their IDs. GenetecMapBadge picks a badge number and facility code according to the credential's
' format type and can split raw bits through ProcessCustomCardFormat. It then links the badge to a
' user, either as a dependency on a UserData in the current batch or through a database lookup.
' GenetecMapGroupReader and the two cardholder-group walkers turn one access rule into join rows.
' They find group, reader, user and timezone IDs by external IDs built from GetExternalIDPrefix
' plus a Guid, so those rows have to exist in the database before the join rows are built. The m_
' settings fields below steer all of this mapping.
Imports System.Data.Common
Imports System.Linq.Expressions
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization
Imports DataManagerBase
Imports DataManagerBase.cBaseDataManager
Imports Genetec.Sdk
Imports Genetec.Sdk.Entities
Imports Genetec.Sdk.Enums
Imports RestSharp
Imports Ralvaria
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

Partial Public Class GenetecDataManager
    Inherits cBaseDataManager

    ''' <summary>
    ''' Configured custom event names; RefreshCustomEvents compares each one with the system's
    ''' custom event names to find the matching event IDs.
    ''' </summary>
    Private m_sCardholderEvent As String
    Private m_sCredentialEvent As String
    Private m_sCardholderEventDenied As String
    Private m_sCredentialEventDenied As String
    Private m_sAreaEvent As String
    ''' <summary>
    ''' Bit positions used by ProcessCustomCardFormat, counted from the right-hand (least
    ''' significant) end of the raw binary string.
    ''' </summary>
    Private m_iCardNumStartBit As Integer
    Private m_iCardNumBitLength As Integer
    Private m_iFCStartBit As Integer
    Private m_iFCBitLength As Integer
    ''' <summary>
    ''' When True, undecoded Wiegand credentials and custom-format credentials with IsCustomFormat
    ''' set get their badge number and facility code from ProcessCustomCardFormat.
    ''' </summary>
    Private m_bCustomCardFormat As Boolean
    ''' <summary>
    ''' Names of credential custom fields copied into badge_field_data_1 to 3; an empty name skips
    ''' that field.
    ''' </summary>
    Private m_sCustomCredentialField1 As String
    Private m_sCustomCredentialField2 As String
    Private m_sCustomCredentialField3 As String


    ''' <summary>
    ''' Scans every custom event in the system configuration and stores the Id of each one whose
    ''' name equals a configured name. m_SendCustomEvent becomes True once any matched Id is not -1,
    ''' and this method never sets it back to False. If two configured names are equal, only the
    ''' first branch of the ElseIf chain receives the Id. A Nothing configuration leaves every field
    ''' unchanged and logs nothing.
    ''' </summary>
    Private Sub RefreshCustomEvents()
        Try
            Dim cfg = CType(_sdk.GetEntity(SystemConfiguration.SystemConfigurationGuid), SystemConfiguration)
            If cfg IsNot Nothing Then
                For Each e As Genetec.Sdk.Entities.CustomEvents.CustomEvent In cfg.CustomEventService.CustomEvents
                    If e.Name = m_sCardholderEvent Then
                        m_iCardholderEventID = e.Id
                        If m_iCardholderEventID <> -1 Then
                            m_SendCustomEvent = True
                        End If
                    ElseIf e.Name = m_sCardholderEventDenied Then
                        m_iCardholderEventDeniedID = e.Id
                        If m_iCardholderEventDeniedID <> -1 Then
                            m_SendCustomEvent = True
                        End If
                    ElseIf e.Name = m_sCredentialEvent Then
                        m_iCredentialEventID = e.Id
                        If m_iCredentialEventID <> -1 Then
                            m_SendCustomEvent = True
                        End If
                    ElseIf e.Name = m_sCredentialEventDenied Then
                        m_iCredentialEventDeniedID = e.Id
                        If m_iCredentialEventDeniedID <> -1 Then
                            m_SendCustomEvent = True
                        End If
                    ElseIf e.Name = m_sAreaEvent Then
                        m_iAreaEventID = e.Id
                        If m_iAreaEventID <> -1 Then
                            m_SendCustomEvent = True
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ' Exceptions are logged as critical instead of being rethrown, so IDs found before the
            ' failure stay set.
            RaiseLoggedEvent("Error Refreshing Custom Events: " & modGeneral.GetExceptionText(ex, 25), LOG_TYPE.CRITICAL)
        End Try
    End Sub


    ''' <summary>
    ''' Returns named doors that have an external ID and no deleted_at, sorted by name. sFilter is
    ''' appended as-is after an AND, with only trailing whitespace trimmed, so it must be a complete
    ''' SQL condition. The result is Nothing both when the query fails and when it finds no rows.
    ''' </summary>
    Public Function GetXPEDoors(sFilter As String, ByRef sErr As String) As List(Of DoorData)
        Dim sSQL As String = "SELECT * from doors where external_id IS NOT NULL and deleted_at IS NULL"
        If sFilter <> "" Then
            sSQL = sSQL & " AND " & sFilter.TrimEnd()
        End If

        sSQL = sSQL & " order by name asc"

        Dim dr As DataRowCollection

        dr = g_dbConn.GetDataRowsBySQL(sSQL, Nothing, Nothing, sErr)
        If dr Is Nothing Then
            Return Nothing
        Else
            If dr.Count = 0 Then
                Return Nothing
            Else
                ' On success sErr is overwritten with a count, e.g. 12 rows give "12doors found."
                ' with no space.
                sErr = dr.Count & "doors found."
                Dim lst As List(Of DoorData) = New List(Of DoorData)

                For Each r As DataRow In dr
                    ' Rows whose name converts to an empty string are counted in sErr but left out
                    ' of the list.
                    Dim s As String = NullToString(r("name"), -1)
                    If s <> "" Then
                        lst.Add(New DoorData(r))
                    End If
                Next


                Return lst
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds a last-zone record from the cardholder's last access point and uses its date for both
    ''' timestamps. htZonesLookup is keyed by the access point Guid string and maps to a zone id; a
    ''' missing key gives -1. The result is Nothing when there is no cardholder or no last access
    ''' point.
    ''' </summary>
    Private Function GenetecMapUsersLastZone(geneUser As Cardholder, htZonesLookup As Hashtable) As Ralvaria.Models.BaseData
        If geneUser IsNot Nothing Then

            If geneUser.LastAccessPoint IsNot Nothing Then
                Dim zd As UserLastZoneData = New UserLastZoneData
                zd.external_id = GetExternalIDPrefix() & geneUser.Guid.ToString
                zd.current_zone_timestamp = geneUser.LastAccessPoint.AccessPointDate
                zd.last_seen_timestamp = geneUser.LastAccessPoint.AccessPointDate
                If htZonesLookup.ContainsKey(geneUser.LastAccessPoint.AccessPointGuid.ToString()) Then
                    zd.current_zone_id = CInt(htZonesLookup(geneUser.LastAccessPoint.AccessPointGuid.ToString()))
                Else
                    zd.current_zone_id = -1
                End If
                Return zd
            End If

            Return Nothing
        Else
            Return Nothing
        End If


    End Function

    ''' <summary>
    ''' Cuts the card number and facility code out of the binary form of the raw hex. Each field
    ''' starts at index = binary length - start bit - bit length. Example: a 26-character binary
    ''' string with card start bit 6 and length 16 gives iStartPos 4, so characters 4 to 19 are
    ''' read. Facility start bit 1 and length 5 give 20, so characters 20 to 24 are read.
    ''' </summary>
    Private Sub ProcessCustomCardFormat(sRaw As String, ByRef o As Ralvaria.Models.BadgeData)
        ''need to map the raw badge 
        '' 107829672373337026696
        ''TeltavioRev
        'Card Number Start Bit: 6
        'Card Number Bit Length: 16
        'Facility Code Start Bit: 1
        'Facility Code Bit Length: 5
        '               00000
        ''87 cardholder  10101
        ''total bits 26
        '' expected badge = 131881

        Dim sRawBin As String = modByteFunctions.HexStringToBinStr(sRaw)

        Dim iStartPos As Integer = sRawBin.Length - m_iCardNumStartBit - m_iCardNumBitLength

        Dim iFCStartPos As Integer = sRawBin.Length - m_iFCStartBit - m_iFCBitLength


        ' If the field would begin before the string or has no length, badge_no falls back to the
        ' raw hex with leading zeros trimmed, which is also GenetecMapBadge's default.
        If iStartPos >= 0 AndAlso m_iCardNumBitLength > 0 Then
            Dim sCardNumBin As String = sRawBin.Substring(iStartPos, m_iCardNumBitLength)
            Dim sCardNumDec As Long = Convert.ToInt64(sCardNumBin, 2)
            o.badge_no = sCardNumDec
        Else
            o.badge_no = sRaw.TrimStart("0"c)
        End If

        If iFCStartPos >= 0 AndAlso m_iFCBitLength > 0 Then
            Dim sFCBin As String = sRawBin.Substring(iFCStartPos, m_iFCBitLength)
            Dim sFCDec As Long = Convert.ToInt64(sFCBin, 2)
            o.facility_code = sFCDec
        Else
            ' An unusable facility field clears facility_code rather than keeping any earlier
            ' value.
            o.facility_code = Nothing
        End If


        ' Uses the configured card-number bit length, not the credential's own; e.g. 16 gives
        ' "0x10" followed by the trimmed raw hex, which replaces the value GenetecMapBadge set.
        o.raw_badge_data = "0x" & m_iCardNumBitLength.ToString("X") & sRaw.TrimStart("0"c)


    End Sub

    ''' <summary>
    ''' Returns Nothing for a missing credential format, empty raw data or any exception, so the
    ''' caller can skip that credential. external_id comes from the credential Guid and
    ''' external_data from the cardholder Guid, both with the same prefix. conn and trans are used
    ''' only for the user lookup. currentLoopList lets the badge link to a user from the same batch.
    ''' </summary>
    Private Function GenetecMapBadge(o2 As Object, cfs2 As Genetec.Sdk.Entities.CustomFields.ICustomFieldService, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef currentLoopList As List(Of Ralvaria.Models.BaseData) = Nothing) As Ralvaria.Models.BadgeData

        Dim dn As Ralvaria.Models.BadgeData = Nothing
        Try


            Dim geneCredential As Credential = CType(o2, Credential)
            Dim iBitLength As Integer = -1
            Dim sRaw As String = ""
            Dim bMapped As Boolean = False

            If geneCredential IsNot Nothing Then
                dn = New Ralvaria.Models.BadgeData
                dn.external_id = GetExternalIDPrefix() & geneCredential.Guid.ToString
                dn.external_data = GetExternalIDPrefix() & geneCredential.CardholderGuid.ToString


                Dim geneCFormat As Genetec.Sdk.Credentials.CredentialFormat = geneCredential.Format
                If geneCFormat Is Nothing Then
                    RaiseLoggedEvent("Credential format is null for credential " & geneCredential.Guid.ToString, LOG_TYPE.DEBUG)
                    Return Nothing
                End If

                '' in genetec, the card is identified by the Raw Data Value within the successors of Credential             
                sRaw = geneCFormat.RawData

                If String.IsNullOrEmpty(sRaw) Then
                    RaiseLoggedEvent("Credential has no raw data for card " & geneCredential.Guid.ToString, LOG_TYPE.DEBUG)
                    Return Nothing
                End If

                iBitLength = geneCFormat.BitLength

                ' Defaults set before the format-specific branches, which may overwrite them; e.g.
                ' BitLength 26 gives raw_badge_data "0x1A" followed by the trimmed raw hex.
                dn.badge_no = sRaw.TrimStart("0"c)
                dn.raw_badge_data = "0x" & iBitLength.ToString("X") & sRaw.TrimStart("0"c)

                ' Only the first matching TypeOf branch runs, so the undecoded and custom checks
                ' are made before the general Wiegand branch.
                If TypeOf geneCFormat Is Genetec.Sdk.Credentials.WiegandUndecodedCredentialFormat Then
                    If m_bCustomCardFormat Then
                        ProcessCustomCardFormat(sRaw, dn)
                    End If
                ElseIf TypeOf geneCFormat Is Genetec.Sdk.Credentials.CustomCredentialFormat Then
                    If m_bCustomCardFormat Then
                        If geneCFormat.IsCustomFormat = True Then ' this is false for a specific CustomCredentialFormat configured in Genetec
                            ProcessCustomCardFormat(sRaw, dn)
                        End If
                    End If
                ElseIf TypeOf geneCFormat Is Genetec.Sdk.Credentials.WiegandCredentialFormat Then
                    Dim geneWiegandFormat As Genetec.Sdk.Credentials.WiegandCredentialFormat = CType(geneCFormat, Genetec.Sdk.Credentials.WiegandCredentialFormat)

                    ' Wiegand formats take the badge number from CardId. Facility is read by
                    ' reflection, so a format without a Facility property leaves facility_code as
                    ' it was.
                    dn.badge_no = CStr(geneWiegandFormat.CardId)

                    Dim fProp = geneCFormat.GetType().GetProperty("Facility")
                    If fProp IsNot Nothing Then
                        Dim facility = fProp.GetValue(geneCFormat)
                        dn.facility_code = CStr(facility)
                    End If

                    Dim s As String = geneWiegandFormat.RawData

                    ' CSN32 badges use the last 8 characters of the raw data as badge_no. Raw data
                    ' shorter than 8 characters makes Substring throw, and the catch then drops
                    ' the badge.
                    If TypeOf geneCFormat Is Genetec.Sdk.Credentials.WiegandStandardCredentialFormat OrElse TypeOf geneCFormat Is Genetec.Sdk.Credentials.WiegandCsn32CredentialFormat Then
                        s = s.Substring(s.Length - 8)
                        If TypeOf geneCFormat Is Genetec.Sdk.Credentials.WiegandCsn32CredentialFormat Then
                            dn.badge_no = s
                        End If
                    End If

                ElseIf TypeOf geneCFormat Is Genetec.Sdk.Credentials.LicensePlateCredentialFormat Then
                    ' License plates keep the plate text in both fields, which replaces the
                    ' hex-prefixed default.
                    Dim geneLP As Genetec.Sdk.Credentials.LicensePlateCredentialFormat = CType(geneCFormat, Genetec.Sdk.Credentials.LicensePlateCredentialFormat)
                    dn.badge_no = geneLP.RawData
                    dn.raw_badge_data = geneLP.RawData
                Else
                    ' Badges with an unknown format are still returned, using the default values.
                    RaiseLoggedEvent("Unrecognized credential format: " & geneCFormat.GetType.ToString, LOG_TYPE.DEBUG)
                End If

                ' Both values are the prefix plus the cardholder Guid. When the matching UserData
                ' is in the current batch, the badge is added to its lstDependencies with
                ' field_to_map "user_id" and the database lookup is skipped.
                If currentLoopList IsNot Nothing AndAlso currentLoopList.Count > 0 Then
                    Dim u As UserData = currentLoopList.OfType(Of UserData)().FirstOrDefault(Function(a) a.external_id = dn.external_data)
                    If u IsNot Nothing Then
                        bMapped = True
                        Dim db As New BaseDataDependency
                        db.data = dn
                        db.field_to_map = "user_id"
                        u.lstDependencies.Add(db)
                    End If
                End If

                If bMapped = False Then
                    ' Looks up users by external_id inside the given connection and transaction,
                    ' passing -1 as the default.
                    dn.user_id = g_dbConn.GetIDFromField(dn.external_data, "users", "external_id", -1, False, conn, trans, False)
                End If

                ' An empty invalid means the badge is usable, which needs an Active credential and
                ' an Active cardholder. Otherwise the cardholder's state takes priority, e.g.
                ' "Cardholder " plus the state name, then "Unknown Status", then the credential
                ' state name.
                If geneCredential.Status IsNot Nothing AndAlso geneCredential.Status.State = CredentialState.Active AndAlso geneCredential.Cardholder IsNot Nothing AndAlso geneCredential.Cardholder.Status.State = CardholderState.Active Then
                    dn.invalid = ""
                Else
                    If Not geneCredential.Cardholder Is Nothing AndAlso Not geneCredential.Cardholder.Status Is Nothing AndAlso geneCredential.Cardholder.Status.State <> CardholderState.Active Then
                        dn.invalid = "Cardholder " & geneCredential.Cardholder.Status.State.ToString()
                    ElseIf geneCredential.Status Is Nothing Then
                        dn.invalid = "Unknown Status"
                    Else
                        dn.invalid = geneCredential.Status.State.ToString()
                    End If
                End If

                If geneCredential.Status IsNot Nothing Then
                    dn.activation_date = geneCredential.Status.ActivationDate
                    dn.expiration_date = geneCredential.Status.ExpirationDate
                    ' Date.MinValue counts as no expiration; only a badge that is otherwise valid
                    ' and whose expiration is before Now is marked expired.
                    If dn.invalid = "" AndAlso geneCredential.Status.ExpirationDate <> Date.MinValue Then
                        If geneCredential.Status.ExpirationDate < Now Then
                            dn.invalid = "expired"
                        Else
                            dn.invalid = ""
                        End If
                    End If
                    If geneCredential.Status.ExpirationDate <> Date.MinValue AndAlso dn.invalid = "" Then
                        dn.expiration_date = geneCredential.Status.ExpirationDate
                        If geneCredential.Status.ExpirationDate < Now Then
                            dn.invalid = "Expired"
                        Else
                            dn.invalid = ""
                        End If
                    End If
                End If


                ''Custom Credential
                If Not String.IsNullOrEmpty(m_sCustomCredentialField1) OrElse Not String.IsNullOrEmpty(m_sCustomCredentialField2) OrElse Not String.IsNullOrEmpty(m_sCustomCredentialField3) Then
                    ' When no custom field service is passed in, it is taken from the system
                    ' configuration; if that also fails, every field value below comes back empty.
                    If cfs2 Is Nothing Then
                        Dim geneConfig = CType(_sdk.GetEntity(SystemConfiguration.SystemConfigurationGuid), SystemConfiguration)
                        If geneConfig IsNot Nothing Then
                            cfs2 = geneConfig.CustomFieldService
                        End If
                    End If

                    If Not String.IsNullOrEmpty(m_sCustomCredentialField1) Then
                        dn.badge_field_data_1 = GetCustomCredentialFieldValue(cfs2, geneCredential.Guid, m_sCustomCredentialField1)
                    End If

                    If Not String.IsNullOrEmpty(m_sCustomCredentialField2) Then
                        dn.badge_field_data_2 = GetCustomCredentialFieldValue(cfs2, geneCredential.Guid, m_sCustomCredentialField2)
                    End If

                    If Not String.IsNullOrEmpty(m_sCustomCredentialField3) Then
                        dn.badge_field_data_3 = GetCustomCredentialFieldValue(cfs2, geneCredential.Guid, m_sCustomCredentialField3)
                    End If


                End If

            End If
        Catch ex As Exception
            ' The inner exception's message is preferred when there is one; any failure makes the
            ' method return Nothing.
            Dim sErrorMessage As String = ""
            If ex.InnerException IsNot Nothing Then
                sErrorMessage = ex.InnerException.Message
            Else
                sErrorMessage = ex.Message
            End If
            RaiseLoggedEvent("Error Mapping Badge: " & dn.badge_no & ": " & sErrorMessage, LOG_TYPE.CRITICAL)
            dn = Nothing

        End Try

        Return dn
    End Function


    ''' <summary>
    ''' Finds the credential custom field by name and reads its value for the given entity Guid.
    ''' Returns an empty string when the service, the field or the value is missing or empty.
    ''' </summary>
    Private Function GetCustomCredentialFieldValue(cfs2 As Genetec.Sdk.Entities.CustomFields.ICustomFieldService, guid As Guid, fieldName As String) As String
        If cfs2 IsNot Nothing Then
            Dim customField As Genetec.Sdk.Entities.CustomFields.CustomField = cfs2.GetCustomField(fieldName, EntityType.Credential)

            If customField IsNot Nothing Then
                Dim custFieldValue As Object = cfs2.GetValue(customField.Guid, guid)
                If custFieldValue IsNot Nothing AndAlso Not String.IsNullOrEmpty(CStr(custFieldValue)) Then
                    Return CStr(custFieldValue)
                End If
            End If
        End If

        Return String.Empty

    End Function


    ''' <summary>
    ''' Returns an empty list when the rule's group is not in groups. Every related access point
    ''' that is an AccessPoint and already exists in readers produces one row, with external_id set
    ''' to the prefix, the rule Guid, "_" and the point Guid.
    ''' </summary>
    Private Function GenetecMapGroupReader(geneAccessRule As Genetec.Sdk.Entities.AccessRule, conn As DbConnection, trans As DbTransaction) As List(Of Ralvaria.Models.BaseData)
        '' returns a list of group_reader objects as base data
        Dim lstBaseData As List(Of Ralvaria.Models.BaseData) = New List(Of BaseData)
        If geneAccessRule IsNot Nothing Then

            Dim iGroupID As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix() & geneAccessRule.Guid.ToString, "groups", "external_id", -1,
                                             False, conn, trans, False)

            If iGroupID <> -1 Then
                'look for reader group relationship first 
                For Each cur In geneAccessRule.RelatedAccessPoints
                    Dim iEntityType As EntityType
                    Try
                        ' An exception with an empty message is taken to mean the Genetec user
                        ' lacks access, and that point is skipped; any other exception is rethrown
                        ' and ends the whole rule.
                        iEntityType = _sdk.GetEntityType(cur)
                    Catch ex As Exception
                        If ex.Message = "" Then
                            RaiseLoggedEvent("Found Access Rule that Genetec User does not have access to. Skipping Guid- " & cur.ToString, LOG_TYPE.DEBUG)
                            Continue For
                        Else
                            Throw ex
                        End If
                    End Try

                    If iEntityType = EntityType.AccessPoint Then
                        Dim rd As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix() & cur.ToString, "readers", "external_id", -1, False, conn, trans, False)

                        If rd <> -1 Then

                            Dim gr As GroupReaderData = New GroupReaderData
                            gr.external_id = GetExternalIDPrefix() & geneAccessRule.Guid.ToString & "_" & cur.ToString
                            gr.group_id = iGroupID
                            gr.reader_id = rd
                            lstBaseData.Add(gr)


                            'timezone Guid is on accessrule object
                            'the timezone object actually has a ID property, a GUID, a Name, etc.
                            'we need the TimeZone.GUID from v_timezones
                            gr.timezone_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & geneAccessRule.ScheduleGuid.ToString, "timezones", "external_id", -1, False, conn, trans, False)


                        End If
                    End If


                Next

            End If
        End If

        Return lstBaseData

    End Function

    ''' <summary>
    ''' Recursively gathers the Guids of cardholders and visitors in a group and all of its nested
    ''' groups into lstGuids. A group named "All cardholders" adds the whole of lstCardholders
    ''' instead. A member reached through several groups is added once for each group.
    ''' </summary>
    Private Sub GetAllUserGuidsFromCardholderGroup(ByVal group As Guid, ByVal ar As AccessRule, iGroupID As Integer, ByRef lstGuids As List(Of Guid), lstCardholders As List(Of Guid))
        ''*******get ALL members of a group (or group of a group...)
        Dim cg2 As CardholderGroup
        Try
            cg2 = _sdk.GetEntity(group)
        Catch ex As Exception
            ' Lack of privilege is recognised from the message text when fetching the group, but
            ' from an empty message when fetching a member.
            If ex.Message.Contains("sufficient privileges") Then
                RaiseLoggedEvent("Found Access Point that Genetec User does not have access to. Skipping Guid- " & group.ToString, LOG_TYPE.DEBUG)
                Exit Sub
            Else
                Throw ex
            End If
        End Try

        If cg2.Name = "All cardholders" Then
            ''add all users!!
            lstGuids.AddRange(lstCardholders)
            Exit Sub
        End If

        Try
            For Each iMemberGuid As Guid In cg2.Members
                Dim iMemberEntityType As EntityType
                Try
                    iMemberEntityType = _sdk.GetEntity(iMemberGuid).EntityType
                Catch ex As Exception
                    If ex.Message = "" Then
                        RaiseLoggedEvent("Found Cardholder or Group that Genetec User does not have access to. Skipping Guid- " & iMemberGuid.ToString, LOG_TYPE.DEBUG)
                        Continue For
                    Else
                        Throw ex
                    End If
                End Try
                If (iMemberEntityType = EntityType.Cardholder Or iMemberEntityType = EntityType.Visitor) Then
                    lstGuids.Add(iMemberGuid)
                ElseIf iMemberEntityType = EntityType.CardholderGroup Then
                    GetAllUserGuidsFromCardholderGroup(iMemberGuid, ar, iGroupID, lstGuids, lstCardholders)
                End If
            Next

        Catch MissMeth As MissingMethodException
            ' A MissingMethodException is logged and ends the walk of this group, but the Guids
            ' already added stay in the list.
            RaiseLoggedEvent("Please check your Genetec SDK version: " & MissMeth.Message, LOG_TYPE.CRITICAL)
        End Try

    End Sub

    ''' <summary>
    ''' Walks the same group tree as GetAllUserGuidsFromCardholderGroup but adds GroupUserData rows
    ''' to lst directly, and only for users already in the users table. The group_id in each row is
    ''' the iGroupID passed in.
    ''' </summary>
    Private Sub AddAllUsersFromCardholderGroup(ByVal group As Guid, ByVal ar As AccessRule, iGroupID As Integer, conn As DbConnection, trans As DbTransaction, ByRef lst As List(Of BaseData))
        '   lst  As basedata(groupuser)
        Dim cg2 As CardholderGroup
        Try
            cg2 = _sdk.GetEntity(group)
        Catch ex As Exception
            If ex.Message.Contains("sufficient privileges") Then
                RaiseLoggedEvent("Found Access Point that Genetec User does not have access to. Skipping Guid- " & group.ToString, LOG_TYPE.DEBUG)
                Exit Sub
            Else
                Throw ex
            End If
        End Try

        ' Only an "All cardholders" group with no explicit members is expanded from the database;
        ' if it has members, they are handled one by one like any other group.
        If cg2.Name = "All cardholders" AndAlso cg2.Members.Count = 0 Then

            RaiseLoggedEvent("All Cardholders group found, adding all users to rule: " & ar.Name, LOG_TYPE.DEBUG)

            Dim sErr As String = ""
            ' Selects every non-deleted user whose external_id starts with this data manager's
            ' prefix.
            Dim sSQL As String = "SELECT id, external_id FROM users WHERE external_id IS NOT NULL AND external_id LIKE '" & GetExternalIDPrefix() & "%' and deleted_at is null"
            Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sSQL, conn, trans, sErr)

            If dt IsNot Nothing Then

                For Each r As DataRow In dt.Rows

                    Dim gu As GroupUserData = New GroupUserData
                    ' The prefix is removed and then added back, so the row's external_id is the
                    ' prefix, the rule Guid, "_" and the bare user id, the same shape the member
                    ' branch builds.
                    Dim idExtExtracted As String = RemoveDMPrefix(NullToString(r("external_id"), ""))
                    gu.external_id = GetExternalIDPrefix() & ar.Guid.ToString & "_" & idExtExtracted
                    gu.group_id = iGroupID
                    gu.external_data = GetExternalIDPrefix() & idExtExtracted
                    gu.user_id = NullToInteger(r("id"), -1)
                    lst.Add(gu)


                Next

            End If

        Else
            '' deal with case where there are users.. add each
            For Each iMemberGuid As Guid In cg2.Members
                Dim iMemberEntityType As EntityType
                Try
                    ' Uses GetEntityType here, while the Guid-collecting walk fetches the whole
                    ' entity to read its type.
                    iMemberEntityType = _sdk.GetEntityType(iMemberGuid)
                Catch ex As Exception
                    If ex.Message = "" Then
                        RaiseLoggedEvent("Found Cardholder or Group that Genetec User does not have access to. Skipping Guid- " & iMemberGuid.ToString, LOG_TYPE.DEBUG)
                        Continue For
                    Else
                        Throw ex
                    End If
                End Try
                If (iMemberEntityType = EntityType.Cardholder Or iMemberEntityType = EntityType.Visitor) Then
                    Dim u As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix() & iMemberGuid.ToString, "users", "external_id", -1, False, conn, trans, False)

                    If u <> -1 Then
                        Dim gu As GroupUserData = New GroupUserData
                        gu.external_id = GetExternalIDPrefix() & ar.Guid.ToString & "_" & iMemberGuid.ToString
                        gu.group_id = iGroupID
                        gu.user_id = u
                        gu.external_data = GetExternalIDPrefix() & iMemberGuid.ToString
                        lst.Add(gu)
                    End If

                ElseIf iMemberEntityType = EntityType.CardholderGroup Then
                    AddAllUsersFromCardholderGroup(iMemberGuid, ar, iGroupID, conn, trans, lst)
                End If
            Next

        End If

    End Sub

End Class
