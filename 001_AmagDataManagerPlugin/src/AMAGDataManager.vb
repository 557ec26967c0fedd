Imports DataManagerBase
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports System.Data.SqlClient
Imports System.Data.Common


''' <summary>
''' Overrides the base data manager's hooks. SetSettings loads the connection string, batch size,
''' filters and templates that the queries and mappers below depend on, so it has to run before any
''' Update* call or AddActivity.
''' </summary>
Public Class AMAGDataManager
    Inherits DataManagerBase.cBaseDataManager

    ''' <summary>
    ''' CardFormat value that, in the HSE edition, makes GetCardholdersPartial append the first
    ''' three SystemCode characters to the card number before matching cards.
    ''' </summary>
    Private Const HSE_PIV As Integer = 1

    Protected m_DatabaseConnString As String
    ''' <summary>
    ''' Colour and priority pairs that AddActivity writes into AlarmColour and AlarmPriority. The
    ''' Access pair is used for badge and muster activities and the Verify pair for
    ''' VerifyActivityData, each chosen by whether entry was granted.
    ''' </summary>
    Protected m_AccessGrantedColor As Integer
    Protected m_AccessDeniedColor As Integer
    Protected m_VerifyGrantedColor As Integer
    Protected m_VerifyDeniedColor As Integer
    Protected m_AccessGrantedPriority As Integer
    Protected m_AccessDeniedPriority As Integer
    Protected m_VerifyGrantedPriority As Integer
    Protected m_VerifyDeniedPriority As Integer
    ''' <summary>
    ''' Fills placeholder {1} of m_sActivityPullQuery when GetAmagActivities formats the activity
    ''' query.
    ''' </summary>
    Protected m_HoursOfActivitiesDownload As Integer
    ''' <summary>
    ''' Custom badge formats apply only when this flag is set and m_htCustomFormats holds an entry
    ''' for the badge's CardFormat or for -1; AMAGMapBadge makes that check for every badge row.
    ''' </summary>
    Protected m_bUseCustomFormat As Boolean = False
    ''' <summary>
    ''' Maps a card format id, stored as an Integer key, to a badge_no template. It is parsed from
    ''' the CustomBadgeFormats setting and set back to Nothing when that setting is missing.
    ''' </summary>
    Protected m_htCustomFormats As Hashtable = Nothing
    ''' <summary>
    ''' Badge filters. GetAmagBadges applies them only in full syncs, while GetWhere turns them into
    ''' a card subquery for full user pulls and for every group-user pull, partial or full.
    ''' </summary>
    Protected m_bFilterLostBadges As Boolean = False
    Protected m_bFilterStoppedBadges As Boolean = False
    Protected m_bFilterForcedInactiveBadges As Boolean = False
    Protected m_bFilterInvalidDateExceeded As Boolean = False
    Protected m_bFilterExpirationDateExceeded As Boolean = False
    ''' <summary>
    ''' Templates with %BADGE_NO%, %FACILITY_CODE%, %EXTERNAL_ID% and %EXTERNAL_DATA_2%
    ''' placeholders. AddActivity fills them from the local badge; this one gives the CardNumber
    ''' column and the next one gives the customer or credential number.
    ''' </summary>
    Protected m_sBadgeFieldToInsert As String = ""
    Protected m_sCusterCodeToInsert As String = ""
    ''' <summary>
    ''' Compared only with SOFTWARE_EDITION.HSE. That edition switches the customer code column,
    ''' adds the PIV card-number suffix and changes the columns of the activity insert.
    ''' </summary>
    Protected m_iSoftwareEdition As Integer = 0
    ''' <summary>
    ''' Composite format string for the activity pull: {0} receives m_LastTxn and {1}
    ''' m_HoursOfActivitiesDownload. The resulting rows must carry the columns the two activity
    ''' mappers read.
    ''' </summary>
    Protected m_sActivityPullQuery As String = ""
    ''' <summary>
    ''' Batch size for flushing users and pictures in UpdateUsersAndPictures. It is the divisor of
    ''' an integer Mod there, so it has to be above zero for the user pull to run.
    ''' </summary>
    Protected m_iUsersPerQuery As Integer = 0
    ''' <summary>
    ''' Source view of cardholders. The UsersView setting replaces it, and both the user pull and
    ''' the badge query's cardholder join read from it.
    ''' </summary>
    Private m_sUsersView As String = "[multiMAX].[dbo].[ViewCardHolderTable]"
    ''' <summary>
    ''' Wrapper for the source database. ConnectToDb and TestSql replace it, and every Get* reader,
    ''' the user pull and AddActivity open their source connections through it, so a status check
    ''' must come first.
    ''' </summary>
    Private m_dbAMAG As cDb = Nothing
    ''' <summary>
    ''' Highest TxnID among activities the mappers accepted. It starts at 0, lives only in memory,
    ''' and feeds placeholder {0} of the activity query.
    ''' </summary>
    Private m_LastTxn As Integer
    ''' <summary>
    ''' Local badge type id that AMAGMapBadge caches on first use; -1 means it has not been loaded
    ''' yet.
    ''' </summary>
    Private m_defaultBadgeType As Integer = -1
    ''' <summary>
    ''' Visitor window in hours around the server's current time, used by GetVisitorsPartial and by
    ''' the log text of the partial user pull.
    ''' </summary>
    Private m_HoursBefore As Integer
    Private m_HoursAfter As Integer
    ''' <summary>
    ''' Partial-sync watermark: the newest ExportTimeStamp seen so far. SetSettings restores it from
    ''' last_partial_sync, and the partial entry points write it back only when a run raised it.
    ''' </summary>
    Private m_dtLastPartialUpdate As Date = New Date(1970, 1, 1)

    Private Const ISO_8601_FORMAT As String = "yyyy-MM-ddTHH:mm:ss"


    ''' <summary>
    ''' Gets the enum type of the data manager
    ''' </summary>
    Public Overrides Function GetDataManagerType() As DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE
        Return modDataManagerEnums.DATAMANAGER_TYPE.AMAG
    End Function

    ''' <summary>
    ''' Source column name to target field, from the CustomFields setting. AMAGMapUser walks it for
    ''' every cardholder row.
    ''' </summary>
    Private customUserFields As Hashtable = Nothing

    ''' <summary>
    ''' Gets the settings for the Data Manager
    ''' </summary>
    Public Overrides Function GetSettings() As System.Collections.Hashtable
        Return m_htSettings
    End Function

    ''' <summary>
    ''' Gets the status of the data Manager
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        Dim sTempErr As String = ""
        Dim bRet As Boolean

        ' ConnectToDb both tests the connection and builds a new m_dbAMAG from the current
        ' connection string. That is why the update entry points call this before they pull
        ' anything.
        bRet = ConnectToDb(sTempErr)
        ' The message is appended after a line break even on success, so callers always get at
        ' least vbCrLf added to whatever sErr already held.
        sErr = sErr & vbCrLf & sTempErr

        Return bRet
    End Function

    ''' <summary>
    ''' Copies each recognised key into its field only when the key is present, so a key missing
    ''' from a later call leaves the earlier value in place. CustomBadgeFormats is the exception: it
    ''' is cleared to Nothing when absent.
    ''' </summary>
    Public Overrides Sub SetSettings(ByVal ht As System.Collections.Hashtable, ByVal dbConn As Ralvaria.Utilities.cDb)
        MyBase.SetSettings(ht, dbConn)

        If m_htSettings.Contains("DbConnectionString") Then
            m_DatabaseConnString = m_htSettings("DbConnectionString")
        End If

        ' Runs after the connection string has been loaded, because it replaces the @Password
        ' placeholder in that string with the password wrapped in single quotes.
        If m_htSettings.Contains("ConnStringPassword") Then
            m_DatabaseConnString = m_DatabaseConnString.Replace("@Password", "'" & m_htSettings("ConnStringPassword") & "'")
        End If

        If m_htSettings.Contains("AccessGrantedColor") Then
            m_AccessGrantedColor = m_htSettings("AccessGrantedColor")
        End If

        If m_htSettings.Contains("AccessDeniedColor") Then
            m_AccessDeniedColor = m_htSettings("AccessDeniedColor")
        End If

        If m_htSettings.Contains("VerifyGrantedColor") Then
            m_VerifyGrantedColor = m_htSettings("VerifyGrantedColor")
        End If

        If m_htSettings.Contains("VerifyDeniedColor") Then
            m_VerifyDeniedColor = m_htSettings("VerifyDeniedColor")
        End If

        If m_htSettings.Contains("AccessGrantedPriority") Then
            m_AccessGrantedPriority = m_htSettings("AccessGrantedPriority")
        End If

        If m_htSettings.Contains("AccessDeniedPriority") Then
            m_AccessDeniedPriority = m_htSettings("AccessDeniedPriority")
        End If

        If m_htSettings.Contains("VerifyGrantedPriority") Then
            m_VerifyGrantedPriority = m_htSettings("VerifyGrantedPriority")
        End If

        If m_htSettings.Contains("VerifyDeniedPriority") Then
            m_VerifyDeniedPriority = m_htSettings("VerifyDeniedPriority")
        End If

        If m_htSettings.Contains("HoursOfActivitiesDownload") Then
            m_HoursOfActivitiesDownload = m_htSettings("HoursOfActivitiesDownload")
        End If

        If m_htSettings.Contains("UseCustomBadgeFormat") Then
            m_bUseCustomFormat = m_htSettings("UseCustomBadgeFormat")
        End If

        ' The format is a list of sets separated by ::, each shaped as card id, ++, a label, &&,
        ' then the template; only the id and the template are used. Example: a set
        ' "5++label&&%CARD_NUMBER%-%PIN%" stores key 5 with template %CARD_NUMBER%-%PIN%.
        If m_htSettings.Contains("CustomBadgeFormats") Then
            Dim sFormats As String = m_htSettings("CustomBadgeFormats")
            If Not sFormats Is Nothing Then
                m_htCustomFormats = New Hashtable
                ' RemoveEmptyEntries drops empty sets, such as the one after a trailing ::. Each
                ' remaining set must contain &&, or indexing aFormatSet(1) throws and SetSettings
                ' stops there.
                Dim aFormatSets() As String = sFormats.Split(New String() {"::"}, StringSplitOptions.RemoveEmptyEntries)
                For Each sFormatSet As String In aFormatSets
                    Dim aFormatSet() As String = sFormatSet.Split(New String() {"&&"}, StringSplitOptions.None)
                    Dim sCardFormat As String = aFormatSet(0)
                    Dim sBadgeFormat As String = aFormatSet(1)
                    Dim aCardFormat() As String = sCardFormat.Split(New String() {"++"}, StringSplitOptions.None)
                    Dim sCardId As String = aCardFormat(0)
                    Dim iCardId As Integer = -1
                    ' TryParse leaves 0 in iCardId when the id is not a number, so such a set is
                    ' stored under card format 0. Negative ids fail the check below and are
                    ' skipped.
                    Integer.TryParse(sCardId, iCardId)
                    If iCardId > -1 Then
                        ' An empty template is skipped, and a repeated card id overwrites the
                        ' template stored before it.
                        If Not String.IsNullOrEmpty(sBadgeFormat) Then
                            m_htCustomFormats(iCardId) = sBadgeFormat
                        End If
                    End If
                Next
            Else
                m_htCustomFormats = Nothing
            End If
        Else
            m_htCustomFormats = Nothing
        End If

        If m_htSettings.Contains("FilterLostBadges") Then
            m_bFilterLostBadges = m_htSettings("FilterLostBadges")
        End If

        If m_htSettings.Contains("FilterStoppedBadges") Then
            m_bFilterStoppedBadges = m_htSettings("FilterStoppedBadges")
        End If

        If m_htSettings.Contains("FilterForcedInactiveBadges") Then
            m_bFilterForcedInactiveBadges = m_htSettings("FilterForcedInactiveBadges")
        End If

        If m_htSettings.Contains("FilterInvalidDateExceeded") Then
            m_bFilterInvalidDateExceeded = m_htSettings("FilterInvalidDateExceeded")
        End If

        If m_htSettings.Contains("FilterExpirationDateExceeded") Then
            m_bFilterExpirationDateExceeded = m_htSettings("FilterExpirationDateExceeded")
        End If

        If m_htSettings.Contains("BadgeFieldToInsert") Then
            m_sBadgeFieldToInsert = m_htSettings("BadgeFieldToInsert")
        End If

        If m_htSettings.Contains("CustomerCodeToInsert") Then
            m_sCusterCodeToInsert = m_htSettings("CustomerCodeToInsert")
        End If

        If m_htSettings.Contains("SoftwareEdition") Then
            m_iSoftwareEdition = m_htSettings("SoftwareEdition")
        End If

        If m_htSettings.Contains("ActivityPullQuery") Then
            m_sActivityPullQuery = m_htSettings("ActivityPullQuery")
        End If

        If m_htSettings.Contains("UsersPerQuery") Then
            m_iUsersPerQuery = m_htSettings("UsersPerQuery")
        End If

        If m_htSettings.Contains("UsersView") Then
            m_sUsersView = m_htSettings("UsersView")
        End If

        If m_htSettings.Contains("CustomFields") Then
            ' The value is kept only when it is a Hashtable; anything else leaves customUserFields
            ' as it was.
            If TypeOf ht("CustomFields") Is Hashtable Then
                customUserFields = m_htSettings("CustomFields")
            End If
        End If

        If m_htSettings.Contains("HoursBefore") Then
            m_HoursBefore = m_htSettings("HoursBefore")
        End If

        If m_htSettings.Contains("HoursAfter") Then
            m_HoursAfter = m_htSettings("HoursAfter")
        End If

        ' Date.TryParse sets m_dtLastPartialUpdate to Date.MinValue when the stored text does not
        ' parse, which restarts the watermark. GetCardholdersPartial still limits exports to the
        ' last day, so such a restart does not pull the whole history.
        If ht.ContainsKey("last_partial_sync") Then

            Date.TryParse(ht("last_partial_sync"), m_dtLastPartialUpdate)

        End If

    End Sub

    ''' <summary>
    ''' Shows the settings form.
    ''' </summary>
    Public Overrides Function ShowSettingsForm() As System.Windows.Forms.DialogResult
        Dim frm As New frmAMAGDMSetupNew()
        Return frm.ShowAMAGDataSetup(m_htSettings, g_dbConn)
    End Function

    ''' <summary>
    ''' Pushes local activities when m_bActivitiesToDM is set and pulls source transactions when
    ''' m_bActivitiesFromDM is set. It returns True whatever happens, so failures show up only in
    ''' the log.
    ''' </summary>
    Public Overrides Function UpdateActivities(sender As Object) As Boolean

        RaiseLoggedEvent("Activity Update Begin: " & Now.ToLongTimeString(), Logging.LOG_TYPE.INFORMATION)

        If m_bActivitiesToDM Then
            'send to core
            Me.SendXPressEntryActivitiesToDM(sender)
        End If

        If m_bActivitiesFromDM Then
            ' Pulled rows go through AMAGMapActivity over one shared local connection. No delete
            ' function is passed because UpdateGenericTable never computes removals for
            ' badge_activities.
            If UpdateGenericTable(AddressOf GetAmagActivities, _
                           "badge_activities", _
                           Nothing, _
                           AddressOf AMAGMapActivity, _
                           AddressOf MyBase.RaiseActivitiesAdded, _
                           Nothing) Then

                RaiseLoggedEvent("Successfully Updated XPE Badge Activity: " & Now.ToLongTimeString(), Logging.LOG_TYPE.INFORMATION)
            Else
                RaiseLoggedEvent("Failed to Update XPE Badge Activity: " & Now.ToLongTimeString(), Logging.LOG_TYPE.ERROR)
            End If
        End If

        RaiseLoggedEvent("Activity Update Finish: " & Now.ToLongTimeString(), Logging.LOG_TYPE.INFORMATION)

        Return True

    End Function


    ''' <summary>
    ''' Reads the same source transactions as UpdateActivities but maps them to last-zone records.
    ''' Both mappers raise m_LastTxn, so whichever of the two runs first changes the {0} value that
    ''' the other's next pull is formatted with.
    ''' </summary>
    Public Overrides Function UpdateOccupancy(sender As Object) As Boolean

        RaiseLoggedEvent("Activity Update Begin: " & Now.ToLongTimeString(), Logging.LOG_TYPE.INFORMATION)

        If m_bPullOccupancy Then
            'call the core DM functions
            If UpdateGenericTable(AddressOf GetAmagActivities, _
                           "badge_activities", _
                           Nothing, _
                           AddressOf AMAGMapUserLastZone, _
                           AddressOf MyBase.RaiseUsersLastZoneUpdated, _
                           Nothing) Then

                RaiseLoggedEvent("Successfully Updated XPE Badge Activity: " & Now.ToLongTimeString(), Logging.LOG_TYPE.INFORMATION)
            Else
                RaiseLoggedEvent("Failed to Update XPE Badge Activity: " & Now.ToLongTimeString(), Logging.LOG_TYPE.ERROR)
            End If
        End If

        RaiseLoggedEvent("Activity Update Finish: " & Now.ToLongTimeString(), Logging.LOG_TYPE.INFORMATION)


        Return True

    End Function


    ''' <summary>
    ''' Refreshes one list. In partial mode the USERS call returns the external ids it pulled
    ''' through oPreviousSyncData, so a later BADGES or GROUPS_USERS call that receives that object
    ''' back limits itself to the same cardholders.
    ''' </summary>
    Public Overrides Function UpdateSingleTable(sender As Object, listName As LISTS, bPartial As Boolean, ByRef sErr As String, Optional ByRef oPreviousSyncData As Object = Nothing) As Boolean

        Dim bRet As Boolean = False
        ' Rebuilds m_dbAMAG from the current connection string before any pull in the Select
        ' below.
        bRet = GetStatus(sErr)

        Dim lsUsersExternal As List(Of String) = Nothing

        If bRet Then

            bRet = False

        End If

        ' Kept so that, after the pull, the code can tell whether the watermark moved and needs to
        ' be persisted.
        Dim dtSavedPartial As Date = m_dtLastPartialUpdate

        'load the previous syncs users
        If bPartial Then

            RaiseLoggedEvent("Single Table Partial Sync Pulling Data From After: " & Format(m_dtLastPartialUpdate, "yyyy-MM-dd HH:mm:ss.fff"), Logging.LOG_TYPE.INFORMATION)

            ' USERS starts a fresh list, which UpdateUsersAndPictures fills with each external id
            ' it reads.
            If listName = modDataManagerEnums.LISTS.USERS Then

                lsUsersExternal = New List(Of String)

            ElseIf listName = modDataManagerEnums.LISTS.BADGES Or listName = modDataManagerEnums.LISTS.GROUPS_USERS Then

                ' A previous USERS result is reused. An object that is not a List(Of String) falls
                ' back to an empty list, which makes BADGES select no rows and GROUPS_USERS return
                ' at once.
                If Not oPreviousSyncData Is Nothing Then

                    Try
                        lsUsersExternal = CType(oPreviousSyncData, List(Of String))
                    Catch ex As Exception
                        lsUsersExternal = New List(Of String)
                    End Try

                Else

                    lsUsersExternal = New List(Of String)
                End If
            End If
        End If

        Select Case listName

            Case LISTS.COMPANIES
                bRet = UpdateGenericTable(AddressOf GetAmagCompanies,
                       "companies",
                       AddressOf AMAGMapCompany,
                       Nothing,
                       AddressOf MyBase.RaiseCompaniesUpdated,
                       AddressOf MyBase.RaiseCompaniesRemoved)

            Case LISTS.GROUPS

                bRet = UpdateGenericTable(AddressOf GetAmagGroups,
                       "groups",
                       AddressOf AMAGMapGroups,
                       Nothing,
                       AddressOf MyBase.RaiseGroupsUpdated,
                       AddressOf MyBase.RaiseGroupsRemoved)


            Case LISTS.READERS
                bRet = UpdateGenericTable(AddressOf GetAmagReaders,
                       "readers",
                       AddressOf AMAGMapReader,
                       Nothing,
                       AddressOf MyBase.RaiseReadersUpdated,
                       AddressOf MyBase.RaiseReadersRemoved)

            Case LISTS.USERS

                bRet = UpdateUsersAndPictures(bPartial, lsUsersExternal)

            Case LISTS.BADGES

                bRet = UpdateBadges(bPartial, lsUsersExternal)

            Case LISTS.GROUPS_READERS

                bRet = UpdateGenericTable(AddressOf GetAmagGroupsReaders,
                      "groups_readers",
                      Nothing,
                      AddressOf AMAGMapGroupReaders,
                      AddressOf MyBase.RaiseGroupsReadersUpdated,
                      AddressOf MyBase.RaiseGroupsReadersRemoved)

            Case LISTS.GROUPS_USERS

                bRet = UpdateGroupsUsers(bPartial, lsUsersExternal)

            Case LISTS.TIMEZONES

                bRet = UpdateGenericTable(AddressOf GetAmagTimeCodes, _
                                     "timezones", _
                                     AddressOf AMAGMapTimeZones, _
                                     Nothing, _
                                     AddressOf MyBase.RaiseTimezonesUpdated, _
                                     AddressOf MyBase.RaiseTimezonesRemoved)

            Case LISTS.TIMEZONE_INTERVALS
                bRet = UpdateGenericTable(AddressOf GetAMAGTimeCodeIntervals, _
                                          "timezone_intervals", _
                                          Nothing, _
                                          AddressOf AMAGMapTimeZoneInterval, _
                                          AddressOf MyBase.RaiseTimezoneIntervalsUpdated, _
                                          AddressOf MyBase.RaiseTimezoneIntervalsRemoved)


            Case LISTS.ACTIVITIES
                bRet = UpdateActivities(sender)

            Case LISTS.OCCUPANCY
                bRet = UpdateOccupancy(sender)

            Case Else

                ' Unsupported lists return False with a message naming the list.
                bRet = False

                sErr = "Single Table Update not supported for " & listName.ToString()

        End Select

        If bPartial Then

            ' The watermark is persisted only when it moved forward, through m_htSettings and the
            ' inherited state-changed event. It uses the same text format that SetSettings parses
            ' back.
            If m_dtLastPartialUpdate > dtSavedPartial Then

                m_htSettings.Item("last_partial_sync") = m_dtLastPartialUpdate
                RaiseTableStateChangedFromDataManager("last_partial_sync", Format(m_dtLastPartialUpdate, "yyyy-MM-dd HH:mm:ss.fff"))

            End If

            ' Only a USERS run hands back its id list; BADGES and GROUPS_USERS leave the caller's
            ' object as it was.
            If listName = LISTS.USERS Then

                If Not lsUsersExternal Is Nothing Then
                    oPreviousSyncData = lsUsersExternal
                End If
            End If

        End If

        Return bRet

    End Function

    ''' <summary>
    ''' Runs each step only while all previous steps succeeded. The order puts companies before
    ''' users (AMAGMapUser looks up local companies), users before badges and group users, and
    ''' groups, readers and time zones before the interval and group-reader mappers that query them
    ''' by external id.
    ''' </summary>
    Public Overrides Function UpdatePartialTables(sender As Object) As Boolean
        Dim sRet As String = ""
        Dim bRet As Boolean = True 'assume success
        'save the last partial update value
        'the base class will update this once it is processed without error
        Dim dtSavedPartial As Date = m_dtLastPartialUpdate
        RaiseLoggedEvent("Partial Table Update Begin: " & Now.ToLongTimeString() & " Last Partial Data Found- " & m_dtLastPartialUpdate, Logging.LOG_TYPE.INFORMATION)

        bRet = GetStatus(sRet)

        If bRet Then
            bRet = UpdateGenericTable(AddressOf GetAmagCompanies,
                   "companies",
                   AddressOf AMAGMapCompany,
                   Nothing,
                   AddressOf MyBase.RaiseCompaniesUpdated,
                   AddressOf MyBase.RaiseCompaniesRemoved)
        End If

        ' Filled by the user pull with every external id it reads, then used to restrict badges
        ' and group users to the same changed cardholders.
        Dim lsUsersExternal As New List(Of String)

        If bRet Then
            bRet = UpdateUsersAndPictures(True, lsUsersExternal)
        End If

        If bRet Then
            bRet = UpdateBadges(True, lsUsersExternal)
        End If


        If bRet Then
            bRet = UpdateGenericTable(AddressOf GetAmagGroups,
                  "groups",
                  AddressOf AMAGMapGroups,
                  Nothing,
                  AddressOf MyBase.RaiseGroupsUpdated,
                  AddressOf MyBase.RaiseGroupsRemoved)
        End If

        If bRet Then
            bRet = UpdateGenericTable(AddressOf GetAmagReaders,
                   "readers",
                   AddressOf AMAGMapReader,
                   Nothing,
                   AddressOf MyBase.RaiseReadersUpdated,
                   AddressOf MyBase.RaiseReadersRemoved)
        End If

        If bRet Then

            bRet = UpdateGenericTable(AddressOf GetAmagTimeCodes, _
                                  "timezones", _
                                  AddressOf AMAGMapTimeZones, _
                                  Nothing, _
                                  AddressOf MyBase.RaiseTimezonesUpdated, _
                                  AddressOf MyBase.RaiseTimezonesRemoved)
        End If

        If bRet Then
            bRet = UpdateGenericTable(AddressOf GetAMAGTimeCodeIntervals, _
                                      "timezone_intervals", _
                                      Nothing, _
                                      AddressOf AMAGMapTimeZoneInterval, _
                                      AddressOf MyBase.RaiseTimezoneIntervalsUpdated, _
                                      AddressOf MyBase.RaiseTimezoneIntervalsRemoved)
        End If

        If bRet Then
            bRet = UpdateGenericTable(AddressOf GetAmagGroupsReaders,
                  "groups_readers",
                  Nothing,
                  AddressOf AMAGMapGroupReaders,
                  AddressOf MyBase.RaiseGroupsReadersUpdated,
                  AddressOf MyBase.RaiseGroupsReadersRemoved)
        End If

        If bRet Then
            bRet = UpdateGroupsUsers(True, lsUsersExternal)
        End If

        ' The watermark is raised inside UpdateUsersAndPictures from the newest cardholder export
        ' time. It is persisted here only when it moved, even if a later step failed.
        If m_dtLastPartialUpdate > dtSavedPartial Then

            m_htSettings.Item("last_partial_sync") = m_dtLastPartialUpdate
            RaiseTableStateChangedFromDataManager("last_partial_sync", Format(m_dtLastPartialUpdate, "yyyy-MM-dd HH:mm:ss.fff"))

        End If

        RaiseLoggedEvent("Partial Table Update Finish: " & Now.ToLongTimeString(), Logging.LOG_TYPE.INFORMATION)
        Return bRet

    End Function


    ''' <summary>
    ''' Full sync in the same order as the partial one but with no date window. The user, badge and
    ''' group-user updaters therefore also compute removals, which they skip in partial mode.
    ''' </summary>
    Public Overrides Function UpdateTables(ByVal sender As Object) As Boolean

        Dim sRet As String = ""
        Dim bRet As Boolean = False

        RaiseLoggedEvent("Full Table Update Begin: " & Now.ToLongTimeString(), Logging.LOG_TYPE.INFORMATION)

        bRet = GetStatus(sRet)
        If bRet Then
            bRet = UpdateGenericTable(AddressOf GetAmagCompanies,
                   "companies",
                   AddressOf AMAGMapCompany,
                   Nothing,
                   AddressOf MyBase.RaiseCompaniesUpdated,
                   AddressOf MyBase.RaiseCompaniesRemoved)
        End If

        ' Collected by the user pull. The full group-user pull below does not use it, because
        ' GetAmagGroupsUsers filters by id only in partial mode.
        Dim lsUsersExternal As New List(Of String)

        If bRet Then
            bRet = UpdateUsersAndPictures(False, lsUsersExternal)
        End If

        If bRet Then
            UpdateBadges(False)
        End If

        If bRet Then
            bRet = UpdateGenericTable(AddressOf GetAmagGroups,
                   "groups",
                   AddressOf AMAGMapGroups,
                   Nothing,
                   AddressOf MyBase.RaiseGroupsUpdated,
                   AddressOf MyBase.RaiseGroupsRemoved)
        End If

        If bRet Then

            bRet = UpdateGenericTable(AddressOf GetAmagReaders,
                   "readers",
                   AddressOf AMAGMapReader,
                   Nothing,
                   AddressOf MyBase.RaiseReadersUpdated,
                   AddressOf MyBase.RaiseReadersRemoved)
        End If

        If bRet Then
            bRet = UpdateGenericTable(AddressOf GetAmagTimeCodes, _
                                  "timezones", _
                                  AddressOf AMAGMapTimeZones, _
                                  Nothing, _
                                  AddressOf MyBase.RaiseTimezonesUpdated, _
                                  AddressOf MyBase.RaiseTimezonesRemoved)
        End If

        If bRet Then
            bRet = UpdateGenericTable(AddressOf GetAMAGTimeCodeIntervals, _
                                      "timezone_intervals", _
                                      Nothing, _
                                      AddressOf AMAGMapTimeZoneInterval, _
                                      AddressOf MyBase.RaiseTimezoneIntervalsUpdated, _
                                      AddressOf MyBase.RaiseTimezoneIntervalsRemoved)
        End If

        If bRet Then
            bRet = UpdateGenericTable(AddressOf GetAmagGroupsReaders,
                  "groups_readers",
                  Nothing,
                  AddressOf AMAGMapGroupReaders,
                  AddressOf MyBase.RaiseGroupsReadersUpdated,
                  AddressOf MyBase.RaiseGroupsReadersRemoved)
        End If

        If bRet Then
            bRet = UpdateGroupsUsers(False, lsUsersExternal)
        End If

        RaiseLoggedEvent("Full Table Update Finish: " & Now.ToLongTimeString(), Logging.LOG_TYPE.INFORMATION)

        Return bRet

    End Function


    ''' <summary>
    ''' Gets the supplied data from the DB and then pass it to the supplied mapping function.
    ''' Supply a lookup table function is applicable
    ''' </summary>
    Private Function UpdateGenericTable(ByVal GetDataFunction As GetDataDelegate,
                                        ByVal sXPETableName As String,
                                        ByVal mapDataFunction As BaseDataDelegateMapData,
                                        ByVal mapRelatedDataFunction As BaseDataLookupTableDelegateMapData,
                                        ByVal updatedFunction As DelegateRecordsUpdated,
                                        ByVal deletedFunction As DelegateRecordDeleted) As Boolean

        ' Only a Nothing table or an exception counts as failure. An empty table is a success with
        ' no rows, and removals are then computed against an empty list.
        Dim bRet As Boolean = True
        Dim lstCurrent As New List(Of BaseData)
        Dim lstDeleted As New List(Of BaseData)
        Dim conn As DbConnection = Nothing

        Try
            Dim dtGeneric As DataTable = Nothing

            If Not GetDataFunction Is Nothing Then
                dtGeneric = GetDataFunction.Invoke()
            End If

            If Not dtGeneric Is Nothing Then

                ' Mappers that query the local database share one connection, opened only when
                ' there are rows and closed in Finally. Row-only mappers get no connection at all.
                If Not mapRelatedDataFunction Is Nothing Then
                    If dtGeneric.Rows.Count > 0 Then
                        conn = g_dbConn.CreateDbConnection("")
                        conn.Open()
                    End If
                End If

                For Each dr As DataRow In dtGeneric.Rows

                    Dim bd As BaseData = Nothing
                    ' Exactly one mapper is expected: the connection-taking one when it is
                    ' supplied, otherwise the row-only one.
                    If Not mapRelatedDataFunction Is Nothing Then

                        bd = mapRelatedDataFunction.Invoke(dr, conn)
                    Else

                        bd = mapDataFunction.Invoke(dr)
                    End If

                    ' A mapper returns Nothing to drop a row it cannot place, for example an
                    ' activity whose cardholder has no local badge.
                    If Not bd Is Nothing Then
                        lstCurrent.Add(bd)
                    End If
                Next
            Else

                bRet = False
            End If

        Catch ex As Exception
            bRet = False
            Me.RaiseLoggedEvent("Failed to update " & sXPETableName & ": " & ex.Message, Logging.LOG_TYPE.ERROR)
        Finally
            If Not conn Is Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        ' Removal is computed only after a successful pull, so a failed read never removes local
        ' records. badge_activities is never checked, which is why its callers pass no delete
        ' function.
        If bRet Then
            If sXPETableName <> "badge_activities" Then
                lstDeleted = GetDeletedRecords(sXPETableName, lstCurrent, True)
                If lstDeleted.Count > 0 Then
                    deletedFunction.Invoke(lstDeleted)
                End If
            End If
        End If

        ' Rows mapped before a failure are still raised as updated.
        If lstCurrent.Count > 0 Then
            updatedFunction.Invoke(lstCurrent)
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Builds an OR list of visitor card ids for the partial user query. The clause uses alias v,
    ''' which must match the visitor view join in UpdateUsersAndPictures. iVisitorCount is set only
    ''' when rows come back.
    ''' </summary>
    Private Function GetVisitorsPartial(AMAGConn As DbConnection, ByRef sErr As String, ByRef iVisitorCount As Integer) As String

        'step 1 - find visitors that are updated over the last partial window
        '----------------------------------------------------------------------
        Dim sSQLVisitor As String = "Select v.* " &
                                    "FROM [multiMAX].[dbo].[ViewVisitorTable] v "

        'Get visitors whose sign in or sign out falls between the configured hours before and after now
        Dim sWhereVisitor As String = "WHERE v.CardID IS NOT NULL AND" & vbCrLf &
            "        (v.LastSignInDateTime >= DATEADD(hour, " & -m_HoursBefore & ", GETDATE()) AND" & vbCrLf &
            "        v.LastSignInDateTime <= DATEADD(hour, " & m_HoursAfter & ", GETDATE()) OR " & vbCrLf &
            "        (v.LastSignOutDateTime >= DATEADD(hour, " & -m_HoursBefore & ", GETDATE()) AND" & vbCrLf &
            "        v.LastSignOutDateTime  <= DATEADD(hour, " & m_HoursAfter & ", GETDATE())))"

        Dim sOrderVisitor As String = "ORDER BY CARDID desc "
        ' The WHERE reads as CardID present AND (sign-in inside the window OR sign-out inside it).
        ' With HoursBefore 4 and HoursAfter 2, the window runs from four hours before to two hours
        ' after the database server's clock.
        sSQLVisitor = sSQLVisitor & sWhereVisitor & sOrderVisitor

        Dim dt As DataTable = m_dbAMAG.GetDataTableBySQL(sSQLVisitor, AMAGConn, Nothing, sErr)

        Dim sWhereVisitors As String = ""

        If Not dt Is Nothing Then

            If dt.Rows.Count > 0 Then
                iVisitorCount = dt.Rows.Count

                For Each dr As DataRow In dt.Rows


                    Dim sCardId As String = NullToString(dr("CardID"), "")

                    Dim iCardId As Integer = -1

                    ' TryParse leaves 0 for non-numeric ids, so those ids, and any id not above
                    ' zero, get no clause.
                    Integer.TryParse(sCardId, iCardId)

                    If iCardId > 0 Then
                        sWhereVisitors = sWhereVisitors & " (v.CardID = '" & sCardId & "') OR"
                    End If

                Next

                ' Cuts the trailing " OR", which is three characters long. Ids 12 and 7 give
                ' (v.CardID = '12') OR (v.CardID = '7').
                sWhereVisitors = sWhereVisitors.Substring(0, sWhereVisitors.Length - 3)
            Else

                RaiseLoggedEvent("Partial Sync. No Visitors to pull", Logging.LOG_TYPE.DEBUG)
            End If
        End If

        Return sWhereVisitors
    End Function

    ''' <summary>
    ''' Finds cardholders exported since the watermark and returns an OR list that matches their
    ''' cards on alias ci, the card view join in the partial user query. It also raises
    ''' dtPartialLastExportField to the newest ExportTimeStamp seen, which the caller later copies
    ''' into the watermark.
    ''' </summary>
    Private Function GetCardholdersPartial(AMAGConn As DbConnection, ByRef sErr As String, ByRef iCardHolderCount As Integer, ByRef dtPartialLastExportField As DateTime, lastPartialSync As String) As String

        'step 2 - find changes to cardholders to handle those assigned visitor cardids
        '--------------------------------------------------------------------------------
        Dim sSQLCardholders As String = "SELECT ch.*, i.FaceImage FROM [multiMAXExport].[dbo].[DataExportTable] ch LEFT JOIN [multiMAX].[Reporting].[CardHolderImage] i ON ch.CardNumber = i.CardId "

        ' Both time conditions apply, so the window never reaches back more than one day. A
        ' watermark three days old still yields only the last day's exports.
        Dim sWhereCardHolder As String = " ch.CardNumber IS NOT NULL AND " &
                                            "(ch.RecordRequest = 0 OR ch.RecordRequest = 1 OR ch.RecordRequest = 72) AND " &
                                            "(ch.ExportTimeStamp >= '" & lastPartialSync & "' AND " &
                                            "ch.ExportTimeStamp > DATEADD(day, -1, GETDATE())) "

        Dim sOrderCardHolder As String = " ORDER BY CardNumber desc "

        sSQLCardholders = sSQLCardholders & " WHERE " & sWhereCardHolder & sOrderCardHolder

        Dim dt As DataTable = m_dbAMAG.GetDataTableBySQL(sSQLCardholders, AMAGConn, Nothing, sErr)

        Dim sWhereCardHolders As String = ""

        If Not dt Is Nothing Then
            If dt.Rows.Count > 0 Then

                iCardHolderCount = dt.Rows.Count

                ' The HSE edition keys cards by CredentialNumber instead of CustomerCode.
                Dim sCustomerCodeField As String = "CustomerCode"
                If m_iSoftwareEdition = SOFTWARE_EDITION.HSE Then
                    sCustomerCodeField = "CredentialNumber"
                End If

                For Each dr As DataRow In dt.Rows

                    Dim sCardNumber As String = NullToString(dr("CardNumber"), "")

                    ' For HSE PIV cards the first three characters of SystemCode are appended.
                    ' CardNumber 123456 with SystemCode 7890 becomes 123456789.
                    If m_iSoftwareEdition = SOFTWARE_EDITION.HSE AndAlso NullToInteger(dr("CardFormat"), -1) = HSE_PIV AndAlso NullToString(dr("SystemCode"), "").Length >= 3 Then
                        sCardNumber = sCardNumber & NullToString(dr("SystemCode"), "").Substring(0, 3)
                    End If

                    Dim lCardNumber As Long = -1

                    ' Long.TryParse leaves 0 on failure, so an unparsable number is logged and
                    ' then skipped by the check below. An empty number keeps -1 and is skipped
                    ' without a log entry.
                    If Not String.IsNullOrEmpty(sCardNumber) AndAlso Not Long.TryParse(sCardNumber, lCardNumber) Then
                        RaiseLoggedEvent("Failed to parse long for card number: " & sCardNumber & " with CardID: " & NullToInteger(dr("CardID"), -1), Logging.LOG_TYPE.ERROR)
                    End If

                    If lCardNumber > 0 Then

                        Try
                            ' Keeps the low 32 bits as a signed Int32 (on little-endian
                            ' platforms). 3000000000 becomes -1294967296, while numbers up to
                            ' 2147483647 stay the same. This is the signed form that AMAGMapBadge
                            ' turns back into an unsigned badge number.
                            sCardNumber = BitConverter.ToInt32(BitConverter.GetBytes(lCardNumber), 0).ToString()
                        Catch ex As Exception
                            RaiseLoggedEvent("Failed to convert signed badge number to unsigned badge number", Logging.LOG_TYPE.ERROR)
                        End Try

                        sWhereCardHolders = sWhereCardHolders & " (ci.CardNumber = '" & SqlTextLiteral(sCardNumber) & "' AND ci.CustomerCodeNumber='" & SqlTextLiteral(NullToString(dr.Item(sCustomerCodeField), "")) & "') OR"
                    End If

                    ' Tracks the newest export time across all rows, including rows that produced
                    ' no clause, so the watermark moves past them too.
                    If NullToDate(dr("ExportTimeStamp")) > dtPartialLastExportField Then
                        dtPartialLastExportField = CDate(dr("ExportTimeStamp"))
                    End If

                Next

                ' Trims the trailing " OR" only when at least one clause was added.
                If sWhereCardHolders.Length >= 3 Then
                    sWhereCardHolders = sWhereCardHolders.Substring(0, sWhereCardHolders.Length - 3)
                End If
            Else

                RaiseLoggedEvent("Partial Sync. No Cardholder to pull", Logging.LOG_TYPE.DEBUG)
            End If

        Else

            RaiseLoggedEvent("Partial Sync Failure.  Error pulling updated cardholders- " & sErr, Logging.LOG_TYPE.ERROR)

        End If

        Return sWhereCardHolders

    End Function

    ''' <summary>
    ''' Joins the two OR lists into one WHERE clause. Both present gives " WHERE cardholders OR
    ''' visitors"; one present gives just that list; none gives an empty string, which
    ''' UpdateUsersAndPictures treats as nothing to pull.
    ''' </summary>
    Private Function GetPartialWhere(sWhereCardHolder As String, sVisitorsWhere As String) As String
        Dim sPartialWhere As String = " WHERE "
        If Not String.IsNullOrEmpty(sWhereCardHolder) OrElse Not String.IsNullOrEmpty(sVisitorsWhere) Then
            If Not String.IsNullOrEmpty(sWhereCardHolder) Then
                sPartialWhere = sPartialWhere & sWhereCardHolder
                If Not String.IsNullOrEmpty(sVisitorsWhere) Then
                    sPartialWhere = sPartialWhere & " OR " & sVisitorsWhere
                Else
                    sPartialWhere = sPartialWhere & sVisitorsWhere
                End If
            Else
                sPartialWhere = sPartialWhere & sVisitorsWhere
            End If

        Else
            sPartialWhere = ""
        End If

        Return sPartialWhere

    End Function

    ''' <summary>
    ''' Streams cardholders through a data reader, mapping each row to a user and, when there is an
    ''' image, a picture, and flushes both lists in batches of m_iUsersPerQuery. In partial mode it
    ''' pulls only the visitors and cardholders found by the two helpers. Only full mode reports
    ''' removed users.
    ''' </summary>
    Private Function UpdateUsersAndPictures(Optional bPartial As Boolean = False, Optional ByRef lsUserExternal As List(Of String) = Nothing) As Boolean

        Dim bRet As Boolean = True
        Dim lstCurrent As New List(Of BaseData)
        Dim lstCurrentMember As New List(Of BaseData)
        Dim lstPictures As New List(Of BaseData)
        Dim lstDeleted As New List(Of BaseData)
        Dim sErr As String = ""
        Dim conn As DbConnection = Nothing

        ' Newest ExportTimeStamp seen by GetCardholdersPartial. It is copied into
        ' m_dtLastPartialUpdate once a row has been read.
        Dim dtLastPartialExportTimestampField As New DateTime(1970, 1, 1)

        Dim sAction As String = "Downloading Users"

        Try

            Dim sSQLWhere As String = " WHERE ch.CardId IS NOT NULL"
            Dim sSQLOrder As String = " ORDER BY CARDID desc "

            Dim sPartialDate As String = Format(m_dtLastPartialUpdate, "yyyy-MM-dd HH:mm:ss.fff")

            ' One source connection serves the helper queries, the count and the reader; it is
            ' closed in Finally.
            conn = m_dbAMAG.CreateDbConnection()
            conn.Open()

            Dim sSQL As String = ""
            Dim iActualUserNumber As Integer

            If bPartial Then

                Dim iCardholderCount As Integer = 0
                Dim iVisitorCount As Integer = 0
                sAction = "Downloading Visitors with access between " & Format(DateAdd(DateInterval.Hour, -m_HoursBefore, DateTime.Now), "yyyy-MM-dd HH:mm:ss.fff") & " and " & Format(DateAdd(DateInterval.Hour, m_HoursAfter, DateTime.Now), "yyyy-MM-dd HH:mm:ss.fff")
                RaiseLoggedEvent(sAction, Logging.LOG_TYPE.INFORMATION)
                Dim sWhereVisitors As String = GetVisitorsPartial(conn, sErr, iVisitorCount)

                sAction = "Downloading Users added / modified since " & sPartialDate
                RaiseLoggedEvent(sAction, Logging.LOG_TYPE.INFORMATION)
                Dim sWhereCardHolders As String = GetCardholdersPartial(conn, sErr, iCardholderCount, dtLastPartialExportTimestampField, sPartialDate)

                ' Returns before the main query when neither helper found rows, and the watermark
                ' then stays where it was.
                If iCardholderCount = 0 And iVisitorCount = 0 Then
                    Return True
                End If
                ' Aliases ci and v here are the ones the helper clauses refer to. Renaming either
                ' join means changing GetVisitorsPartial and GetCardholdersPartial as well.
                sSQL = "Select ch.*, i.FaceImage, v.Status FROM " & m_sUsersView & " ch LEFT JOIN [multiMAX].[Reporting].[CardHolderImage] i On ch.CardId = i.CardId LEFT JOIN [multiMAX].[dbo].[ViewCardInfoTable] ci On ch.CardId = ci.CardID LEFT JOIN [multiMAX].[dbo].[ViewVisitorTable] v on ch.CardID = v.CardID"
                sSQLWhere = GetPartialWhere(sWhereCardHolders, sWhereVisitors)

                If String.IsNullOrWhiteSpace(sSQLWhere) Then
                    Return True
                End If

            Else

                ' Full mode joins visitor status only for rows flagged Visitor = 1, so other
                ' cardholders get a NULL Status.
                sSQL = "Select ch.*, i.FaceImage, v.Status FROM " & m_sUsersView & " ch  LEFT JOIN [multiMAX].[Reporting].[CardHolderImage] i On ch.CardID = i.CardId  LEFT JOIN [multiMAX].[dbo].[ViewVisitorTable] v on ch.Visitor=1 AND ch.CardID = v.CardID "
                ' Appends the badge filters to " WHERE ch.CardId IS NOT NULL". GetWhere needs an
                ' existing condition because what it adds begins with AND.
                GetWhere(sSQLWhere)

            End If

            sSQLOrder = " ORDER BY CARDID desc "
            sSQL = sSQL & sSQLWhere & sSQLOrder


            If Not bPartial Then
                ' The total is counted only in full mode and only feeds the progress messages, so
                ' partial runs report their progress against 0.
                iActualUserNumber = m_dbAMAG.ExecuteScalarQuery("Select COUNT(*) FROM " & m_sUsersView & " ch " & sSQLWhere, "", conn, Nothing, sErr)
            End If

            ' Maps local company external_id to local id for AMAGMapUser. Hashtable.Add throws on
            ' a duplicate external_id, which ends the whole pull in the outer Catch.
            Dim htCompanies As New System.Collections.Hashtable
            Dim CompanySQL As String = "Select id, external_id FROM companies WHERE deleted_at Is NULL And external_id Is Not NULL"
            Dim dtCompanies As DataTable = g_dbConn.GetDataTableBySQL(CompanySQL)

            If Not dtCompanies Is Nothing AndAlso dtCompanies.Rows.Count > 0 Then
                For Each row As DataRow In dtCompanies.Rows
                    htCompanies.Add(row("external_id"), row("id"))
                Next
            End If

            RaiseLoggedEvent("SQL: " & sSQL, Logging.LOG_TYPE.DEBUG)

            Using cmd As DbCommand = m_dbAMAG.NewDbCommand(sSQL, conn)
                Using rdr As DbDataReader = cmd.ExecuteReader()

                    Dim iErrCount As Integer = 0
                    Dim iHumanCount As Integer = 0
                    While rdr.Read() 'DON'T assume only one row

                        Try
                            iHumanCount = iHumanCount + 1

                            '/////////////////// Next User
                            Dim usr As UserData = AMAGMapUser(rdr, htCompanies)

                            ' The id is collected for every row read, so the caller can limit
                            ' badges and group users to the same cardholders.
                            If Not lsUserExternal Is Nothing Then
                                lsUserExternal.Add(usr.external_id)
                            End If

                            ' lstCurrent keeps every user for the removal check at the end, while
                            ' lstCurrentMember is cleared after each batch.
                            lstCurrent.Add(usr)


                            'Single call for all Members of a DataRow
                            lstCurrentMember.Add(usr)


                            Dim pic As PictureData = AMAGMapPicture(rdr)
                            If Not pic Is Nothing Then
                                lstPictures.Add(pic)
                            End If

                            ' Example: with m_iUsersPerQuery 500 and 1200 rows, batches go out
                            ' after rows 500 and 1000, and the last 200 are sent after the loop.
                            ' Pictures follow the same batches.
                            If iHumanCount Mod m_iUsersPerQuery = 0 Then

                                RaiseLoggedEvent("Downloaded " & iHumanCount & "/" & iActualUserNumber & " users", Logging.LOG_TYPE.INFORMATION)

                                If lstCurrentMember.Count > 0 Then
                                    RaiseUsersUpdated(lstCurrentMember, Nothing)
                                    lstCurrentMember.Clear()
                                End If

                                If lstPictures.Count > 0 Then
                                    RaisePicturesUpdated(lstPictures)
                                    lstPictures.Clear()
                                End If


                            End If

                            ' The watermark moves only after a row has been read, so a query that
                            ' fails or returns nothing leaves it unchanged.
                            If bPartial Then
                                If dtLastPartialExportTimestampField > m_dtLastPartialUpdate Then
                                    m_dtLastPartialUpdate = dtLastPartialExportTimestampField
                                End If

                            End If

                        Catch ex As Exception
                            ' Up to five failing rows are logged and skipped. The sixth ends the
                            ' loop with bRet False, which also skips the removal check.
                            iErrCount = iErrCount + 1

                            If rdr Is Nothing Then
                                RaiseLoggedEvent("DataReader is nothing: " & ex.Message & vbCrLf & ". Exiting Function", Logging.LOG_TYPE.ERROR)
                                bRet = False
                                Exit While
                            Else

                                If iErrCount > 5 Then

                                    bRet = False
                                    RaiseLoggedEvent("Error Count Exceeded: " & ex.Message & vbCrLf & ". Exiting Function", Logging.LOG_TYPE.ERROR)
                                    Exit While

                                End If
                            End If

                            Dim sMessage As String = "Failed to retrieve user: " & ex.Message & vbCrLf &
                        "Error: " & ex.Message

                            RaiseLoggedEvent(sMessage, Logging.LOG_TYPE.ERROR)

                        End Try

                    End While


                End Using 'rdr
            End Using 'cmd

            'grab the remaining records if any
            If lstCurrentMember.Count > 0 Then


                RaiseLoggedEvent("Downloaded " & iActualUserNumber & "/" & iActualUserNumber & " users", Logging.LOG_TYPE.INFORMATION)
                RaiseUsersUpdated(lstCurrentMember, Nothing)
            End If

            'grab the remaining pictures if any
            If lstPictures.Count > 0 Then
                RaisePicturesUpdated(lstPictures)
            End If

            ' Removals are computed only for a full pass with no errors, because a partial list
            ' holds only the changed users.
            If bRet Then
                If Not bPartial Then
                    lstDeleted = GetDeletedRecords("users", lstCurrent, True)
                    If lstDeleted.Count > 0 Then
                        RaiseUsersRemoved(lstDeleted)
                    End If
                End If
            End If

        Catch ex As Exception
            Dim sErrMessage As String = ""
            If ex.InnerException IsNot Nothing Then
                sErrMessage = ex.InnerException.ToString
            End If

            RaiseLoggedEvent("Failed to Get Users and images: " & vbCrLf & ex.Message & vbCrLf & sErrMessage, Logging.LOG_TYPE.ERROR)

        Finally
            If Not conn Is Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        Return bRet

    End Function

    ''' <summary>
    ''' Pulls badges, maps each against a table of local users, and raises them as updated. That
    ''' user table carries each user's external_data, which AMAGMapBadge reads as visitor status.
    ''' </summary>
    Private Function UpdateBadges(Optional bPartial As Boolean = False, Optional ByRef lsUserExternal As List(Of String) = Nothing) As Boolean

        Dim bRet As Boolean = True
        Dim lstCurrent As New List(Of BaseData)
        Dim lstDeleted As New List(Of BaseData)

        '_________________Get Cards________________________
        Try

            Dim dt As DataTable = Nothing

            Dim lsBadgeUserMap As New Hashtable 'external_id=>{user_id, external_data}

            dt = GetAmagBadges(bPartial, lsUserExternal)

            If Not dt Is Nothing Then
                If dt.Rows.Count > 0 Then

                    ' Loads only users whose external_id contains this manager's prefix. The map
                    ' is built only when badges came back, so an empty pull skips this query.
                    Dim sSQLExternal As String = "SELECT id, external_id, external_data FROM users WHERE deleted_at IS NULL AND external_id IS NOT NULL AND external_id LIKE '%" & GetExternalIDPrefix() & "%'"
                    Dim dtExternal As DataTable = g_dbConn.GetDataTableBySQL(sSQLExternal)

                    If Not dtExternal Is Nothing Then
                        For Each drExternal As DataRow In dtExternal.Rows
                            ' A repeated external_id overwrites the earlier entry. Each value
                            ' pairs the local id with external_data, where AMAGMapUser puts a
                            ' visitor's status.
                            lsBadgeUserMap(drExternal.Item("external_id")) = New KeyValuePair(Of String, String)(NullToString(drExternal.Item("id"), ""), NullToString(drExternal.Item("external_data"), ""))
                        Next
                    End If
                End If

                RaiseLoggedEvent("Mapping badges to users.  This may take some time...", Logging.LOG_TYPE.INFORMATION)
                Dim iHumanCount As Integer = 0

                For Each dr As DataRow In dt.Rows


                    Dim bd As BaseData = Nothing
                    bd = AMAGMapBadge(dr, lsBadgeUserMap)

                    iHumanCount = iHumanCount + 1

                    ' Progress is logged every 1000 badges at verbose level.
                    If iHumanCount Mod 1000 = 0 Then
                        Me.RaiseLoggedEvent(String.Format("Mapped {0}/{1} badges to users", iHumanCount, dt.Rows.Count), Logging.LOG_TYPE.VERBOSE)
                    End If

                    If Not bd Is Nothing Then
                        lstCurrent.Add(bd)
                    End If
                Next
            Else
                ' A Nothing table from GetAmagBadges marks failure, which also skips the removal
                ' check.
                bRet = False
            End If

        Catch ex As Exception
            bRet = False
            Me.RaiseLoggedEvent("Failed to Get Badges: " & ex.Message, Logging.LOG_TYPE.ERROR)

        End Try

        ' Removal needs a full, successful pull, because partial lists hold only the changed
        ' cardholders' badges.
        If bRet AndAlso Not bPartial Then
            lstDeleted = GetDeletedRecords("badges", lstCurrent, True)
            If lstDeleted.Count > 0 Then
                MyBase.RaiseBadgesRemoved(lstDeleted)
            End If
        End If

        ' Badges are raised even after a failure, as far as they were mapped.
        If lstCurrent.Count > 0 Then
            MyBase.RaiseBadgesUpdated(lstCurrent)
        End If

        Return bRet

    End Function


    ''' <summary>
    ''' Groups Users has no IDs
    ''' </summary>
    Private Function UpdateGroupsUsers(Optional bPartial As Boolean = False, Optional ByRef lsUserExternal As List(Of String) = Nothing) As Boolean

        Dim bRet As Boolean = True
        Dim lstCurrent As New List(Of BaseData)
        Dim lstDeleted As New List(Of BaseData)

        Dim conn As DbConnection = Nothing

        ' In partial mode with no changed users there is nothing to pull, and True is returned.
        If bPartial Then
            If lsUserExternal Is Nothing OrElse lsUserExternal.Count = 0 Then
                Return bRet
            End If
        End If

        Try
            Dim dt As DataTable = Nothing
            dt = GetAmagGroupsUsers(bPartial, lsUserExternal)

            If Not dt Is Nothing Then

                ' The local connection is needed only to load the two mapping tables. It opens
                ' when there are rows and is closed right after those tables are loaded.
                If dt.Rows.Count > 0 Then
                    conn = g_dbConn.CreateDbConnection()
                    conn.Open()
                End If

                ' Both tables map local external_id to id for AMAGMapGroupsUsers, so each row is
                ' resolved in memory instead of with its own query.
                Dim htGroups As Hashtable = GetTableMappingsIntoHashTable("groups",
                                                                          "external_id",
                                                                          False,
                                                                          conn,
                                                                          Nothing)
                Dim htUsers As Hashtable = GetTableMappingsIntoHashTable("users",
                                                                         "external_id",
                                                                         False,
                                                                         conn,
                                                                         Nothing)


                If Not conn Is Nothing Then
                    If conn.State = ConnectionState.Open Then
                        conn.Close()
                    End If
                    conn.Dispose()
                    conn = Nothing
                End If

                RaiseLoggedEvent("Mapping Groups to Users.  This may take some time...", Logging.LOG_TYPE.INFORMATION)
                Dim iHumanCount As Integer = 0

                For Each dr As DataRow In dt.Rows

                    Dim bd As BaseData = Nothing
                    bd = AMAGMapGroupsUsers(dr, htGroups, htUsers)

                    iHumanCount = iHumanCount + 1

                    If iHumanCount Mod 1000 = 0 Then
                        Me.RaiseLoggedEvent(String.Format("Mapped {0}/{1} user groups", iHumanCount, dt.Rows.Count), Logging.LOG_TYPE.VERBOSE)
                    End If

                    If Not bd Is Nothing Then
                        lstCurrent.Add(bd)
                    End If
                Next
            Else

                ' Only a Nothing table marks failure here. GetAmagGroupsUsers returns its
                ' pre-built table even when its queries fail.
                bRet = False
            End If


        Catch ex As Exception
            bRet = False
            Me.RaiseLoggedEvent("Failed to Get Groups Users: " & ex.Message, Logging.LOG_TYPE.ERROR)
        Finally
            If Not conn Is Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        ' Removal is checked only after a full, successful pull.
        If bRet Then
            If Not bPartial Then
                lstDeleted = GetDeletedRecords("groups_users", lstCurrent, True)
                If lstDeleted.Count > 0 Then
                    MyBase.RaiseGroupsUsersRemoved(lstDeleted)

                End If
            End If

        End If


        If lstCurrent.Count > 0 Then
            MyBase.RaiseGroupsUsersUpdated(lstCurrent)
        End If

        Return bRet

    End Function

    Protected Overridable Function RunTestConnect() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Replaces m_dbAMAG with a new wrapper on every call, then opens and closes one connection to
    ''' test it. The wrapper stays in place even when the open fails, and sErr is written only on
    ''' failure.
    ''' </summary>
    Private Function ConnectToDb(Optional ByRef sErr As String = "") As Boolean

        Dim bRet As Boolean = True

        m_dbAMAG = New cDb(m_DatabaseConnString, "System.Data.SqlClient")

        Dim conn As DbConnection = Nothing
        Try

            conn = m_dbAMAG.CreateDbConnection()
            conn.Open()

        Catch ex As Exception
            sErr = "Failed to connect to database: " & vbCrLf & ex.Message
            bRet = False
        Finally
            If Not conn Is Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn = Nothing
            End If
        End Try

        Return bRet

    End Function

    ''' <summary>
    ''' Builds a new m_dbAMAG, opens a connection from m_DatabaseConnString, and runs the caller's
    ''' SQL over that connection. It returns the table, or Nothing with sErr set.
    ''' </summary>
    Public Function TestSql(ByVal sSQL As String, ByRef sErr As String) As DataTable
        Dim dt As DataTable = Nothing
        Dim conn As DbConnection = Nothing
        Try

            m_dbAMAG = New cDb(m_DatabaseConnString, "System.Data.SqlClient")
            conn = m_dbAMAG.CreateDbConnection()
            conn.Open()
            dt = g_dbConn.GetDataTableBySQL(sSQL, conn, Nothing, sErr)

        Catch ex As Exception
            sErr = ex.Message
        Finally
            If Not conn Is Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        Return dt

    End Function

    'ADD ACTIVITY
    ''' <summary>
    ''' Main entry point for all AMAG activities
    ''' </summary>
    Public Overrides Function AddActivity(ByVal obj As ActivityData, ByVal sender As Object, ByRef sErr As String, Optional ByVal conn As System.Data.Common.DbConnection = Nothing, Optional ByVal trans As System.Data.Common.DbTransaction = Nothing) As modXPEModelDataTypes.ACTIVITY_RESULT
        Dim sReaderName As String = ""
        Dim sFirstName As String = ""
        Dim sLastName As String = ""
        Dim iCompanyID As Integer = -1
        ' Starts as the activity's own reader id, but is replaced below by the door's external
        ' entry or exit reader id.
        Dim sReaderId As String = obj.reader_id
        Dim bCheckExit As Boolean = False
        Dim bVerifyOnly As Boolean = False
        Dim sCustomerCode As String = ""
        Dim sAccessCode As String = ""
        Dim iCredentialIssueLevel As Integer = 0
        ' Both numbers stay 0 for unknown badges and whenever their template text does not parse.
        Dim lCredentialNumber As Long = 0
        Dim lCardNumber As Long = 0
        Dim sDoorQuery As String = ""
        Dim retVal As ACTIVITY_RESULT = ACTIVITY_RESULT.SUCCESS

        ' The source connection is opened late, after every local lookup has succeeded, and is
        ' also closed in Finally.
        Dim dbConn As DbConnection = Nothing

        Try

            ' Badge and verify activities find their door by door_id. Muster activities carry only
            ' a reader, so their door is found through that reader's door_id.
            If TypeOf obj Is BadgeActivityData Or TypeOf obj Is VerifyActivityData Then
                'Get the name of the reader on the out side, if known determine which side it is on, and its reader id and exit bit
                'Get reader information
                sDoorQuery = "SELECT * from doors where id=" & obj.door_id

                If TypeOf obj Is VerifyActivityData Then
                    bVerifyOnly = True
                End If

            ElseIf TypeOf obj Is MusterActivityData Then
                sDoorQuery = "SELECT d.* FROM readers " & vbCrLf &
                              "                                  LEFT JOIN doors d ON d.id = readers.door_id WHERE " & vbCrLf &
                              "                                  d.deleted_at IS NULL AND readers.deleted_at IS NULL" & vbCrLf &
                              "                                  AND readers.id = " & obj.reader_id

            End If

            RaiseLoggedEvent("DB Query: " & sDoorQuery, Logging.LOG_TYPE.DEBUG)
            'Utility Class
            Dim dtReader As DataRowCollection = g_dbConn.GetDataRowsBySQL(sDoorQuery, conn, trans, sErr)

            ' A Nothing result means the lookup itself failed and gives DB_ERR; a row count other
            ' than one gives DATA_ERR.
            If dtReader Is Nothing Then
                Return ACTIVITY_RESULT.DB_ERR
            End If

            'If there is junky data, only one row should be returned
            If dtReader.Count <> 1 Then
                sErr = "Activity invalid doors data."
                Return ACTIVITY_RESULT.DATA_ERR
            End If

            If TypeOf obj Is BadgeActivityData Or TypeOf obj Is VerifyActivityData Then
                ' Heading into the door's zone_2 means the entry side. With zone_1 10 and zone_2
                ' 20, a zone_end_id of 20 picks the entry reader and 10 the exit reader, the same
                ' pairing AMAGMapActivity uses when it sets zone_end_id.
                bCheckExit = NullToInteger(dtReader.Item(0).Item("zone_2_id"), -1) = obj.zone_end_id 'setting the multimax REAL reader id and exit stuff
            ElseIf TypeOf obj Is MusterActivityData Then
                ' Muster activities always use the exit reader.
                bCheckExit = False
            End If

            If bCheckExit Then
                sReaderId = NullToString(dtReader(0).Item("external_entry_reader_id"), "")
            Else
                sReaderId = NullToString(dtReader(0).Item("external_exit_reader_id"), "")
            End If

            ' An empty or non-numeric reader id on the door ends with DATA_ERR before anything is
            ' written to the source.
            If sReaderId = "" Then
                sErr = "Activity invalid door missing reader."
                Return ACTIVITY_RESULT.DATA_ERR
            End If

            Dim iReaderId As Integer
            If Not Integer.TryParse(sReaderId, iReaderId) Then
                sErr = "Activity invalid door missing reader."
                Return ACTIVITY_RESULT.DATA_ERR
            End If

            ' The door stores the local reader id; the source device id comes from that reader's
            ' external_id.
            Dim sReaderQuery As String = "SELECT * from readers where id = " & iReaderId
            'Utility Class
            dtReader = g_dbConn.GetDataRowsBySQL(sReaderQuery, conn, trans, sErr)

            If dtReader Is Nothing Then
                Return ACTIVITY_RESULT.DB_ERR
            End If

            'If there is junky data, only one row should be returned
            If dtReader.Count <> 1 Then
                sErr = "Activity invalid readers data."
                Return ACTIVITY_RESULT.DATA_ERR
            End If


            sReaderName = dtReader.Item(0).Item("name")

            ' RemoveDMPrefix strips the manager prefix. The rest must convert to an Integer, or
            ' the exception handler returns PROCESS_ERR.
            Dim iDeviceId As Integer = RemoveDMPrefix(dtReader(0).Item("external_id"))


            'First find who badged in/out at what reader and granted/denied
            '--------------------------------------------------------------
            'All Badge Activities. Find the user in XPE or set up the default bad badge user when not found
            If obj.user_id > 0 Then 'means we know this badge has been stored before

                ' Matches the badge by number within the user, and both must have external ids and
                ' not be deleted. Exactly one row is required.
                Dim sQuery As String = "SELECT u.first_name, u.last_name, c.external_id, c.name, " &
                        "b.external_id as 'external_badge_id', " &
                        "b.external_data, b.external_data_2, b.badge_no, b.facility_code " &
                        "FROM users u LEFT JOIN companies c ON c.id = u.company_id LEFT JOIN badges b ON b.user_id = u.id AND b.badge_no = '" & obj.badge_no.Replace("'", "''") & "' where u.id = '" & obj.user_id & "' " &
                        " AND u.external_id IS NOT NULL AND b.external_id IS NOT NULL " &
                            " And b.deleted_at Is NULL And u.deleted_at Is NULL "

                RaiseLoggedEvent("DB Query: " & sQuery, Logging.LOG_TYPE.DEBUG)

                Dim sBadgeNumber As String = ""
                Dim sFacilityCode As String = ""
                Dim sBadgeExternalId As String = ""
                Dim sBadgeExternalData2 As String = ""

                Dim dtUser As DataTable = g_dbConn.GetDataTableBySQL(sQuery, conn, trans, sErr)

                If dtUser Is Nothing Then
                    Return ACTIVITY_RESULT.DB_ERR
                End If

                If dtUser.Rows.Count <> 1 Then
                    sErr = "Activity invalid users data."
                    Return ACTIVITY_RESULT.DATA_ERR
                End If

                sFirstName = dtUser.Rows(0).Item("first_name")
                sLastName = dtUser.Rows(0).Item("last_name")
                ' These badge fields were written by AMAGMapBadge: facility_code holds the source
                ' customer code, external_data the card issue level, and external_data_2 the raw
                ' source card number. A non-numeric issue level becomes 0 below.
                sBadgeNumber = NullToString(dtUser.Rows(0).Item("badge_no"), "")
                sFacilityCode = NullToString(dtUser.Rows(0).Item("facility_code"), "")
                sBadgeExternalId = RemoveDMPrefix(NullToString(dtUser.Rows(0).Item("external_badge_id"), ""))
                Dim sBadgeExternalData As String = NullToString(dtUser.Rows(0).Item("external_data"), "")
                sBadgeExternalData2 = NullToString(dtUser.Rows(0).Item("external_data_2"), "")
                ' The company id is the local company's external_id with the prefix removed, or -1
                ' when it is missing.
                iCompanyID = NullToInteger(RemoveDMPrefix(NullToString(dtUser.Rows(0).Item("external_id"), "")), -1) 'INT
                Dim sCompanyName As String = NullToString(dtUser.Rows(0).Item("name"), "") 'String

                ' Example: with m_sCusterCodeToInsert set to %FACILITY_CODE% and a facility code
                ' of 123, sCustomerCode becomes 123. A template without placeholders is used as
                ' written.
                sCustomerCode = m_sCusterCodeToInsert.Replace("%BADGE_NO%", sBadgeNumber)
                sCustomerCode = sCustomerCode.Replace("%FACILITY_CODE%", sFacilityCode)
                sCustomerCode = sCustomerCode.Replace("%EXTERNAL_ID%", sBadgeExternalId)
                sCustomerCode = sCustomerCode.Replace("%EXTERNAL_DATA_2%", sBadgeExternalData2)

                ' The same placeholders build the CardNumber value. %EXTERNAL_DATA_2% yields the
                ' source's own signed card number, untouched by custom badge formats.
                sAccessCode = m_sBadgeFieldToInsert.Replace("%BADGE_NO%", sBadgeNumber)
                sAccessCode = sAccessCode.Replace("%FACILITY_CODE%", sFacilityCode)
                sAccessCode = sAccessCode.Replace("%EXTERNAL_ID%", sBadgeExternalId)
                sAccessCode = sAccessCode.Replace("%EXTERNAL_DATA_2%", sBadgeExternalData2)

                If Not Integer.TryParse(sBadgeExternalData, iCredentialIssueLevel) Then
                    iCredentialIssueLevel = 0
                End If

                ' A value that does not parse leaves 0 and is logged only at verbose level; the
                ' row is still inserted.
                If Not Long.TryParse(sAccessCode, lCardNumber) Then
                    RaiseLoggedEvent("Invalid Badge Number, could Not convert to integer- " & sAccessCode, Logging.LOG_TYPE.VERBOSE)
                End If
                If Not Long.TryParse(sCustomerCode, lCredentialNumber) Then
                    RaiseLoggedEvent("Invalid Customer Code, could Not convert to integer- " & sCustomerCode, Logging.LOG_TYPE.VERBOSE)
                End If
            Else

                ' Unknown badges still produce a transaction, with the badge number as last name
                ' and no device or card columns.
                RaiseLoggedEvent("Sending Unknown Badge: " & obj.badge_no, Logging.LOG_TYPE.VERBOSE)
                sFirstName = "(No Record)"
                sLastName = obj.badge_no
            End If

            Dim iETextColor As Integer
            Dim iEPriority As Integer
            Dim iEResponseMnemonic As Integer

            'Set values specific to this activity
            If Not bVerifyOnly Then
                ' Badge and muster activities get DoorEntry or DoorDenied. Verify activities,
                ' further down, set only colour and priority and leave the mnemonic at 0.
                If obj.entry_granted Then
                    iETextColor = m_AccessGrantedColor
                    iEPriority = m_AccessGrantedPriority
                    iEResponseMnemonic = ResponseMnemonic.DoorEntry

                Else
                    iEResponseMnemonic = ResponseMnemonic.DoorDenied
                    iETextColor = m_AccessDeniedColor
                    iEPriority = m_AccessDeniedPriority
                End If
            Else
                If obj.entry_granted Then
                    iETextColor = m_VerifyGrantedColor
                    iEPriority = m_VerifyGrantedPriority

                Else
                    iETextColor = m_VerifyDeniedColor
                    iEPriority = m_VerifyDeniedPriority
                End If
            End If

            ' The transaction goes to the source database over its own connection. The conn and
            ' trans arguments serve only the local lookups above.
            dbConn = m_dbAMAG.CreateDbConnection(sErr)
            If dbConn Is Nothing Then
                Return ACTIVITY_RESULT.DB_CONN_ERR
            End If
            dbConn.Open()


            'INSERT ENTRY--------------------------
            Dim sSQL As String = ""
            Dim alParms As New List(Of DbParameter)

            ' Known users get device and card columns; the unknown-badge insert below leaves them
            ' out.
            If obj.user_id > 0 Then
                ' m_iSoftwareEdition is compared with SOFTWARE_EDITION.HSE here and again when
                ' the parameters are added. The two checks must stay in step, or the SQL and its
                ' parameters disagree.
                If m_iSoftwareEdition = SOFTWARE_EDITION.HSE Then
                    sSQL = "INSERT INTO multiMaxImport.dbo.TxnImportTable(" &
                           "TxnDateTime, " &
                           "WhatField, " &
                           "WhereField, " &
                           "FirstName, " &
                           "LastName, " &
                           "TimeZone, " &
                           "AlarmColour, " &
                           "AlarmPriority, " &
                           "Alarm, " &
                           "CompanyID, " &
                           "DeviceID, " &
                           "DeviceType, " &
                           "ResponseMnemonic, " &
                           "CardNumber, " &
                           "CredentialNumber, " &
                           "CredentialIssueLevel) VALUES (" &
                           "@TxnDateTime, " &
                           "@WhatField, " &
                           "@WhereField, " &
                           "@FirstName, " &
                           "@Lastname, " &
                           "@TimeZone, " &
                           "@AlarmColour, " &
                           "@AlarmPriority, " &
                           "@Alarm, " &
                           "@CompanyID, " &
                           "@DeviceID, " &
                           "@DeviceType, " &
                           "@ResponseMnemonic, " &
                           "@CardNumber, " &
                           "@CredentialNumber, " &
                           "@CredentialIssueLevel)"
                Else
                    sSQL = "INSERT INTO multiMaxImport.dbo.TxnImportTable(" &
                            "TxnDateTime, " &
                            "WhatField, " &
                            "WhereField, " &
                            "FirstName, " &
                            "LastName, " &
                            "TimeZone, " &
                            "AlarmColour, " &
                            "AlarmPriority, " &
                            "Alarm, " &
                            "CompanyID, " &
                            "DeviceID, " &
                            "DeviceType, " &
                            "ResponseMnemonic, " &
                            "CardNumber, " &
                            "CustomerCode) VALUES (" &
                            "@TxnDateTime, " &
                            "@WhatField, " &
                            "@WhereField, " &
                            "@FirstName, " &
                            "@Lastname, " &
                            "@TimeZone, " &
                            "@AlarmColour, " &
                            "@AlarmPriority, " &
                            "@Alarm, " &
                            "@CompanyID, " &
                            "@DeviceID, " &
                            "@DeviceType, " &
                            "@ResponseMnemonic, " &
                            "@CardNumber, " &
                            "@CustomerCode)"
                End If

                ' ToLocalTime treats a UTC or Unspecified timestamp as UTC and shifts it to local
                ' time, the reverse of the ToUniversalTime in AMAGMapActivity.
                alParms.Add(m_dbAMAG.NewDbParameter("TxnDateTime", DbType.DateTime, obj.timestamp.ToLocalTime()))
                alParms.Add(m_dbAMAG.NewDbParameter("WhatField", DbType.String, IIf(String.IsNullOrEmpty(obj.notes), "", obj.notes)))
                alParms.Add(m_dbAMAG.NewDbParameter("WhereField", DbType.String, sReaderName))
                alParms.Add(m_dbAMAG.NewDbParameter("FirstName", DbType.String, sFirstName))
                alParms.Add(m_dbAMAG.NewDbParameter("LastName", DbType.String, sLastName))
                alParms.Add(m_dbAMAG.NewDbParameter("TimeZone", DbType.String, ""))
                alParms.Add(m_dbAMAG.NewDbParameter("AlarmColour", DbType.Int32, iETextColor))
                alParms.Add(m_dbAMAG.NewDbParameter("AlarmPriority", DbType.Int32, iEPriority))
                alParms.Add(m_dbAMAG.NewDbParameter("Alarm", DbType.Boolean, 0))
                alParms.Add(m_dbAMAG.NewDbParameter("CompanyID", DbType.Int32, iCompanyID))
                alParms.Add(m_dbAMAG.NewDbParameter("DeviceID", DbType.Int32, iDeviceId))
                alParms.Add(m_dbAMAG.NewDbParameter("DeviceType", DbType.Int32, AMAGIONetDeviceTypes.READER))
                alParms.Add(m_dbAMAG.NewDbParameter("ResponseMnemonic", DbType.Int32, iEResponseMnemonic))
                alParms.Add(m_dbAMAG.NewDbParameter("CardNumber", DbType.Int32, lCardNumber))
                If m_iSoftwareEdition = SOFTWARE_EDITION.HSE Then
                    alParms.Add(m_dbAMAG.NewDbParameter("CredentialNumber", DbType.Int32, lCredentialNumber))
                    alParms.Add(m_dbAMAG.NewDbParameter("CredentialIssueLevel", DbType.Int32, iCredentialIssueLevel))
                Else
                    alParms.Add(m_dbAMAG.NewDbParameter("CustomerCode", DbType.Int32, lCredentialNumber))
                End If
            Else

                sSQL = "INSERT INTO multiMaxImport.dbo.TxnImportTable(" &
                        "TxnDateTime, " &
                        "WhatField, " &
                        "WhereField, " &
                        "FirstName, " &
                        "LastName, " &
                        "TimeZone, " &
                        "AlarmColour, " &
                        "AlarmPriority, " &
                        "Alarm, " &
                        "CompanyID, " &
                        "ResponseMnemonic ) VALUES (" &
                        "@TxnDateTime, " &
                        "@WhatField, " &
                        "@WhereField, " &
                        "@FirstName, " &
                        "@Lastname, " &
                        "@TimeZone, " &
                        "@AlarmColour, " &
                        "@AlarmPriority, " &
                        "@Alarm, " &
                        "@CompanyID, " &
                        "@ResponseMnemonic)"
                alParms.Add(m_dbAMAG.NewDbParameter("TxnDateTime", DbType.DateTime, obj.timestamp.ToLocalTime()))
                alParms.Add(m_dbAMAG.NewDbParameter("WhatField", DbType.String, "Unknown Card Identifier [" & obj.badge_no & "]"))
                alParms.Add(m_dbAMAG.NewDbParameter("WhereField", DbType.String, sReaderName))
                alParms.Add(m_dbAMAG.NewDbParameter("FirstName", DbType.String, sFirstName))
                alParms.Add(m_dbAMAG.NewDbParameter("LastName", DbType.String, sLastName))
                alParms.Add(m_dbAMAG.NewDbParameter("TimeZone", DbType.String, ""))
                alParms.Add(m_dbAMAG.NewDbParameter("AlarmColour", DbType.Int32, iETextColor))
                alParms.Add(m_dbAMAG.NewDbParameter("AlarmPriority", DbType.Int32, iEPriority))
                alParms.Add(m_dbAMAG.NewDbParameter("Alarm", DbType.Boolean, 0))
                alParms.Add(m_dbAMAG.NewDbParameter("CompanyID", DbType.Int32, iCompanyID))
                alParms.Add(m_dbAMAG.NewDbParameter("ResponseMnemonic", DbType.Int32, ResponseMnemonic.UnknownCard))
            End If
            ' The count of affected rows decides success. Zero or less becomes PROCESS_ERR, with
            ' the card values added to the message.
            Dim res As Integer = m_dbAMAG.ExecuteNonQuery(sSQL, alParms, sErr, dbConn)

            If Not dbConn Is Nothing Then
                If dbConn.State = ConnectionState.Open Then
                    dbConn.Close()
                End If
                dbConn.Dispose()
            End If

            If res <= 0 Then
                sErr = "Failed to insert activity: " & sErr & vbCrLf & "Card Number: " & lCardNumber & " Customer Code:" & lCredentialNumber
                retVal = ACTIVITY_RESULT.PROCESS_ERR
            End If

        Catch ex As SqlException
            ' SqlClient errors, including a failed open, are reported as connection errors; any
            ' other exception is reported as a processing error.
            sErr = "Failed to connect to AMAG db: " & vbCrLf & modGeneral.GetExceptionText(ex)
            retVal = ACTIVITY_RESULT.DB_CONN_ERR
        Catch ex As Exception
            sErr = "Error in add activity: " & vbCrLf & GetExceptionText(ex)
            retVal = ACTIVITY_RESULT.PROCESS_ERR
        Finally

            If Not dbConn Is Nothing Then
                If dbConn.State = ConnectionState.Open Then
                    dbConn.Close()
                End If
                dbConn.Dispose()
                dbConn = Nothing
            End If

        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Turns one source transaction into a badge activity. It returns Nothing when the cardholder
    ''' has no local badge, the activity is already recorded, or the reader belongs to no door. Only
    ''' returned activities raise m_LastTxn.
    ''' </summary>
    Public Function AMAGMapActivity(ByVal dr As DataRow, ByVal conn As DbConnection) As ActivityData
        Dim sErr As String = ""
        Dim activity As New BadgeActivityData

        activity.external_id = GetExternalIDPrefix() & dr.Item("TxnID")

        ' The source time is read as local time and stored as UTC.
        activity.timestamp = dr("DateTimeOfTxn")
        activity.timestamp = activity.timestamp.ToUniversalTime()

        ' User external ids are the prefix plus CardID, as AMAGMapUser builds them. Only the first
        ' matching badge row is used.
        Dim eid As String = GetExternalIDPrefix() & dr("CardID")
        Dim qry As String = "SELECT b.id AS badge_id, b.badge_no, u.id AS user_id, u.last_name || ', ' || u.first_name AS user_name FROM badges b LEFT JOIN users u ON u.id = b.user_id WHERE b.deleted_at IS NULL AND u.deleted_at IS NULL AND u.external_id = '" & SqlTextLiteral(eid) & "'"
        Dim dtUser As DataTable = g_dbConn.GetDataTableBySQL(qry, conn, Nothing, sErr)

        If Not dtUser Is Nothing AndAlso dtUser.Rows.Count > 0 Then
            activity.badge_id = dtUser.Rows(0).Item("badge_id")
            activity.badge_no = dtUser.Rows(0).Item("badge_no")
            activity.user_id = dtUser.Rows(0).Item("user_id")
            activity.user_name = dtUser.Rows(0).Item("user_name")
        Else
            Return Nothing
        End If

        ' Duplicate check: an existing activity for this user strictly within two seconds either
        ' side counts as already added. A transaction at 10:00:00 is skipped when one exists
        ' between 09:59:58 and 10:00:02, since the scalar returns its id and any id above zero
        ' counts as a match.
        Dim dateStart As Date = activity.timestamp.AddSeconds(-2)
        Dim dateend As Date = activity.timestamp.AddSeconds(2)

        Dim sDateStart As String = Format(dateStart, "yyyy-MM-dd HH:mm:ss.FFFFFFF")
        Dim sDateEnd As String = Format(dateend, "yyyy-MM-dd HH:mm:ss.FFFFFFF")

        Dim eventCount As Integer = g_dbConn.ExecuteScalarQuery("select id from badge_activities where user_id=" & activity.user_id & " AND timestamp > '" & sDateStart & "' AND timestamp < '" & sDateEnd & "' ", "", conn, Nothing, "")
        If eventCount > 0 Then
            'already added
            Return Nothing
        End If

        ' The device id is compared with both reader columns of every door. Only the first door
        ' row is used, and when its exit reader matches, the exit side is taken even if the entry
        ' reader matches too.
        Dim readerId = GetExternalIDPrefix() & dr("DeviceID")
        qry = "SELECT d.id, d.zone_1_id, d.zone_2_id, d.external_entry_reader_id, d.external_exit_reader_id, rExit.external_id as exit_external, rEntry.external_id as entry_external FROM doors d LEFT JOIN readers rExit ON d.external_exit_reader_id = rExit.id LEFT JOIN readers rEntry ON d.external_entry_reader_id = rEntry.id WHERE (rExit.external_id = '" & SqlTextLiteral(readerId) & "' OR rEntry.external_id = '" & SqlTextLiteral(readerId) & "') AND d.deleted_at IS NULL "

        Dim dtDoor As DataTable = g_dbConn.GetDataTableBySQL(qry, conn, Nothing, sErr)
        If Not dtDoor Is Nothing AndAlso dtDoor.Rows.Count > 0 Then

            ' An exit moves from zone_2 to zone_1; an entry moves from zone_1 to zone_2.
            If NullToString(dtDoor.Rows(0).Item("exit_external"), "") = readerId Then 'exit wins
                activity.reader_id = NullToInteger(dtDoor.Rows(0).Item("external_exit_reader_id"), -1)
                activity.zone_start_id = dtDoor.Rows(0).Item("zone_2_id")
                activity.zone_end_id = dtDoor.Rows(0).Item("zone_1_id")

            ElseIf NullToString(dtDoor.Rows(0).Item("entry_external"), "") = readerId Then
                activity.reader_id = NullToInteger(dtDoor.Rows(0).Item("external_entry_reader_id"), -1)
                activity.zone_end_id = dtDoor.Rows(0).Item("zone_2_id")
                activity.zone_start_id = dtDoor.Rows(0).Item("zone_1_id")
            End If

            activity.door_id = dtDoor.Rows(0).Item("id")

            ' Only the three known mnemonics get notes; any other value is recorded as not
            ' granted, with empty notes.
            Select Case NullToInteger(dr("ResponseMnemonic"), -1)
                Case ResponseMnemonic.DoorEntry
                    activity.entry_granted = True
                    activity.notes = "Access Granted"
                Case ResponseMnemonic.DoorDenied
                    activity.entry_granted = False
                    activity.notes = "Access Denied"
                Case ResponseMnemonic.DoorForced
                    activity.entry_granted = False
                    activity.notes = "Door Forced"
                Case Else
                    activity.entry_granted = False
                    activity.notes = ""
            End Select

        Else
            RaiseLoggedEvent("Activity ignored.  No Door associated with the reader", Logging.LOG_TYPE.VERBOSE)
            Return Nothing
        End If
        ' Compared after stripping the prefix, so m_LastTxn ends up as the highest TxnID among
        ' accepted rows. Rows skipped above do not move it, but a later accepted row with a higher
        ' id moves it past them.
        If m_LastTxn < RemoveDMPrefix(activity.external_id) Then
            m_LastTxn = RemoveDMPrefix(activity.external_id)
        End If

        Return activity
    End Function

    ''' <summary>
    ''' Turns a granted door entry into the user's current zone and last reader, using the same user
    ''' lookup, two-second duplicate check and door match as AMAGMapActivity. Any other mnemonic
    ''' returns Nothing.
    ''' </summary>
    Public Function AMAGMapUserLastZone(ByVal dr As DataRow, ByVal conn As DbConnection) As UserLastZoneData

        Dim sErr As String = ""
        Dim loc As New UserLastZoneData

        Dim iTxnID As Integer = dr("TxnID")
        Dim iBadgeId As Integer = -1

        If NullToInteger(dr("ResponseMnemonic"), -1) <> ResponseMnemonic.DoorEntry Then
            Return Nothing
        End If

        loc.current_zone_timestamp = DateTime.Parse(dr("DateTimeOfTxn")).ToUniversalTime()
        loc.last_seen_timestamp = loc.current_zone_timestamp

        Dim eid As String = GetExternalIDPrefix() & dr("CardID")
        Dim qry As String = "SELECT b.id AS badge_id, b.badge_no, u.id AS user_id, u.external_id as user_external, u.last_name || ', ' || u.first_name AS user_name FROM badges b LEFT JOIN users u ON u.id = b.user_id WHERE b.deleted_at IS NULL AND u.deleted_at IS NULL AND u.external_id = '" & SqlTextLiteral(eid) & "'"
        Dim dtUser As DataTable = g_dbConn.GetDataTableBySQL(qry, conn, Nothing, sErr)

        If Not dtUser Is Nothing AndAlso dtUser.Rows.Count > 0 Then
            loc.external_id = dtUser.Rows(0).Item("user_external")
            ' iBadgeId receives the local user id, which the duplicate check below compares with
            ' user_id.
            iBadgeId = dtUser.Rows(0).Item("user_id")
        Else
            Return Nothing
        End If

        Dim dateStart As Date = DateTime.Parse(loc.current_zone_timestamp).AddSeconds(-2)
        Dim dateend As Date = DateTime.Parse(loc.current_zone_timestamp).AddSeconds(2)

        Dim sDateStart As String = Format(dateStart, "yyyy-MM-dd HH:mm:ss.FFFFFFF")
        Dim sDateEnd As String = Format(dateend, "yyyy-MM-dd HH:mm:ss.FFFFFFF")

        ' An entry already recorded as a badge activity within two seconds either side is skipped.
        Dim eventCount As Integer = g_dbConn.ExecuteScalarQuery("select id from badge_activities where user_id=" & iBadgeId & " AND timestamp > '" & sDateStart & "' AND timestamp < '" & sDateEnd & "' ", "", conn, Nothing, "")
        If eventCount > 0 Then
            Return Nothing
        End If

        Dim readerId As String = GetExternalIDPrefix() & dr("DeviceID")
        qry = "SELECT d.id, d.zone_1_id, d.zone_2_id, d.external_entry_reader_id, d.external_exit_reader_id, rExit.external_id as exit_external, rEntry.external_id as entry_external FROM doors d LEFT JOIN readers rExit ON d.external_exit_reader_id = rExit.id LEFT JOIN readers rEntry ON d.external_entry_reader_id = rEntry.id WHERE (rExit.external_id = '" & SqlTextLiteral(readerId) & "' OR rEntry.external_id = '" & SqlTextLiteral(readerId) & "') AND d.deleted_at IS NULL"
        Dim dtDoor As DataTable = g_dbConn.GetDataTableBySQL(qry, conn, Nothing, sErr)
        If Not dtDoor Is Nothing AndAlso dtDoor.Rows.Count > 0 Then

            ' An exit reader puts the user in zone_1 and an entry reader in zone_2, the same end
            ' zones that AMAGMapActivity assigns.
            If NullToString(dtDoor.Rows(0).Item("exit_external"), "") = readerId Then 'exit always wins
                loc.current_zone_id = dtDoor.Rows(0).Item("zone_1_id")
                loc.last_seen_reader_id = NullToInteger(dtDoor.Rows(0).Item("external_exit_reader_id"), -1)
            ElseIf NullToString(dtDoor.Rows(0).Item("entry_external"), "") = readerId Then
                loc.current_zone_id = dtDoor.Rows(0).Item("zone_2_id")
                loc.last_seen_reader_id = NullToInteger(dtDoor.Rows(0).Item("external_entry_reader_id"), -1)
            End If
        Else
            RaiseLoggedEvent("Activity ignored in User Last Zone Mapping.  No Door associated with the reader", Logging.LOG_TYPE.VERBOSE)
            Return Nothing
        End If

        If m_LastTxn < iTxnID Then
            m_LastTxn = iTxnID
        End If

        Return loc

    End Function

    ''' <summary>
    ''' Reads new source transactions with the configured query; a Nothing result makes
    ''' UpdateGenericTable report failure. The rows must carry TxnID, DateTimeOfTxn, CardID,
    ''' DeviceID and ResponseMnemonic, which the two activity mappers read.
    ''' </summary>
    Private Function GetAmagActivities() As DataTable
        RaiseLoggedEvent("Downloading AMAG Activities", Logging.LOG_TYPE.INFORMATION)

        Dim dt As DataTable = Nothing
        Dim sErr As String = ""

        Dim conn As DbConnection = Nothing
        Try
            'Build the Connection String and Open the Database
            conn = m_dbAMAG.CreateDbConnection()
            conn.Open()

            'Build the SQL
            Dim sSQL As String = ""
            ' Example: with m_LastTxn 1500 and 24 download hours, {0} becomes 1500 and {1} becomes
            ' 24. After start-up {0} is 0 until a mapper accepts a row.
            sSQL = String.Format(m_sActivityPullQuery, m_LastTxn, m_HoursOfActivitiesDownload)

            'Utility Class
            'Return the Data Table
            dt = m_dbAMAG.GetDataTableBySQL(sSQL, conn, Nothing, sErr)

            If dt Is Nothing Then
                RaiseLoggedEvent("Failed to get Activities: " & sErr, Logging.LOG_TYPE.ERROR)
                Return Nothing
            End If

            RaiseLoggedEvent("Downloaded " & dt.Rows.Count & " Activities", Logging.LOG_TYPE.INFORMATION)

        Catch ex As Exception
            RaiseLoggedEvent("Failed to get Readers: " & ex.Message, Logging.LOG_TYPE.ERROR)
        Finally
            If Not conn.State = ConnectionState.Closed Then conn.Close()
            If Not conn Is Nothing Then conn.Dispose()
        End Try

        'return the table
        Return dt

    End Function

    ''' <summary>
    ''' Reads every source company as external_id and name, the two columns AMAGMapCompany reads.
    ''' The result is Nothing when the query reports failure.
    ''' </summary>
    Private Function GetAmagCompanies() As DataTable
        RaiseLoggedEvent("Downloading Companies", Logging.LOG_TYPE.INFORMATION)


        Dim sErr As String = ""
        Dim conn As DbConnection = Nothing
        Dim m_dtCompanies As New DataTable

        Try
            'Build the Connection String and Open the Database
            conn = m_dbAMAG.CreateDbConnection()
            conn.Open()

            'Build the SQL
            Dim sSQL As String = "SELECT c.CompanyID AS 'external_id', c.CompanyName AS 'name' FROM [multiMAX].[dbo].[ViewCompany] c "
            RaiseLoggedEvent("SQL: " & sSQL, Logging.LOG_TYPE.DEBUG)

            m_dtCompanies = m_dbAMAG.GetDataTableBySQL(sSQL, conn, Nothing, sErr)


            If m_dtCompanies Is Nothing Then
                RaiseLoggedEvent("Failed to get Companies: " & sErr, Logging.LOG_TYPE.ERROR)
            Else
                RaiseLoggedEvent("Downloaded " & m_dtCompanies.Rows.Count & " Companies", Logging.LOG_TYPE.INFORMATION)
            End If

        Catch ex As Exception
            RaiseLoggedEvent("Failed to get Amag Companies: " & vbCrLf &
                ex.Message, Logging.LOG_TYPE.ERROR)
        Finally
            If Not conn.State = ConnectionState.Closed Then conn.Close()
            If Not conn Is Nothing Then conn.Dispose()
        End Try

        Return m_dtCompanies

    End Function

    ''' <summary>
    ''' Reads cards joined to their cardholder. The named aliases feed AMAGMapBadge and
    ''' UpdateBadges, and c.* supplies the other card columns AMAGMapBadge reads, such as
    ''' CardFormat, SystemCode and CardIssueLevel.
    ''' </summary>
    Private Function GetAmagBadges(bpartial As Boolean,
                                   Optional lsUserIds As List(Of String) = Nothing) As DataTable

        Dim sErr As String = ""
        Dim conn As DbConnection = Nothing
        Dim dt As DataTable = Nothing
        Dim sSQL As String
        RaiseLoggedEvent("Downloading Badges", Logging.LOG_TYPE.INFORMATION)

        Try

            conn = m_dbAMAG.CreateDbConnection()
            conn.Open()

            sSQL = "SELECT c.CardInfoID AS 'external_id', c.CardID AS 'user_id', c.CardNumber AS 'badge_no', " &
                "c.ActiveDateTime AS 'activation_date', " &
                "c.InactiveDateTime AS 'inactive_date_time', " &
                "c.ExpirationDateTime AS 'expiration_date', " &
                "c.Inactive, c.ForcedInactive, c.Lost, c.StopBadge, c.PINNumber, c.IDSCode, " &
                "CardUsageRemaining AS card_usage_remaining, c.CustomerCodeNumber as 'customer_code_number', " &
                "c.*, ch.PersonIdentifier " &
                "FROM [multiMAX].[dbo].[ViewCardInfoTable] c " &
                "LEFT JOIN " & m_sUsersView & " ch ON ch.CardID = c.CardID "

            Dim sWhere As String = ""

            ' Partial pulls select by cardholder id only and ignore the badge filters. Ids made of
            ' the prefix and 12 and 7 give " WHERE c.CardID IN(12,7)", and an empty list gives
            ' IN(null), which matches nothing.
            If bpartial Then

                sWhere = " WHERE c.CardID IN("

                For Each sId As String In lsUserIds
                    sWhere = sWhere & RemoveDMPrefix(sId) & ","
                Next

                If lsUserIds.Count > 0 Then
                    sWhere = sWhere.TrimEnd(",")
                Else
                    sWhere = sWhere & "null"
                End If

                sWhere = sWhere & ")"
            Else

                ' Full pulls AND together the enabled filters. The two date filters compare with
                ' this machine's clock at the moment the query is built.
                If m_bFilterLostBadges Then
                    If sWhere.Length < 1 Then
                        sWhere = " WHERE "
                    Else
                        sWhere = sWhere & " AND "
                    End If
                    sWhere = sWhere & " (c.Lost = 0) "
                End If

                If m_bFilterStoppedBadges Then
                    If sWhere.Length < 1 Then
                        sWhere = " WHERE "
                    Else
                        sWhere = sWhere & " AND "
                    End If
                    sWhere = sWhere & " (c.StopBadge = 0) "
                End If

                If m_bFilterForcedInactiveBadges Then
                    If sWhere.Length < 1 Then
                        sWhere = " WHERE "
                    Else
                        sWhere = sWhere & " AND "
                    End If
                    sWhere = sWhere & " (c.ForcedInactive = 0) "
                End If

                If m_bFilterInvalidDateExceeded Then
                    If sWhere.Length < 1 Then
                        sWhere = " WHERE "
                    Else
                        sWhere = sWhere & " AND "
                    End If
                    sWhere = sWhere & " (c.InactiveDateTime >= '" & Format(Date.Now(), "yyyy-MM-dd HH:mm:ss.FFF") & "') "
                End If

                If m_bFilterExpirationDateExceeded Then
                    If sWhere.Length < 1 Then
                        sWhere = " WHERE "
                    Else
                        sWhere = sWhere & " AND "
                    End If
                    sWhere = sWhere & " (c.ExpirationDateTime >= '" & Format(Date.Now(), "yyyy-MM-dd HH:mm:ss.FFF") & "') "
                End If

            End If

            If sWhere.Length > 0 Then
                sSQL = sSQL & sWhere
            End If

            RaiseLoggedEvent("SQL: " & sSQL, Logging.LOG_TYPE.DEBUG)

            'Utility Class
            dt = m_dbAMAG.GetDataTableBySQL(sSQL, conn, Nothing, sErr)

            If dt Is Nothing Then
                RaiseLoggedEvent("Failed to get Badges: " & sErr, Logging.LOG_TYPE.ERROR)
            Else
                RaiseLoggedEvent("Downloaded " & dt.Rows.Count & " Badges", Logging.LOG_TYPE.INFORMATION)
            End If


        Catch ex As Exception
            RaiseLoggedEvent("Failed to get Badges: " & ex.Message, Logging.LOG_TYPE.ERROR)
        Finally
            If Not conn.State = ConnectionState.Closed Then conn.Close()
            If Not conn Is Nothing Then conn.Dispose()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Builds one table holding three kinds of groups, told apart by group_type_id: reader groups
    ''' per time code, access codes, and single readers per time code. The table exists before the
    ''' Try, so even failed queries return a table, possibly empty, rather than Nothing.
    ''' </summary>
    Private Function GetAmagGroups() As DataTable

        RaiseLoggedEvent("Downloading Groups", Logging.LOG_TYPE.INFORMATION)

        Dim dt As DataTable = New DataTable
        Dim sErr As String = ""
        Dim conn As DbConnection = Nothing

        Try
            'Build the Connection String and Open the Database
            conn = m_dbAMAG.CreateDbConnection()
            conn.Open()

            dt.Columns.Add("group_name", GetType(String))
            dt.Columns.Add("access_code_id", GetType(String))
            dt.Columns.Add("group_id", GetType(String))
            dt.Columns.Add("reader_id", GetType(String))
            dt.Columns.Add("time_code_id", GetType(String))
            dt.Columns.Add("group_type_id", GetType(Integer))

            'READER GROUPS
            '-------------------------------------------------------------------------------------------------------------------------
            Dim sSql As String = "SELECT DISTINCT rg.ReaderGroupName AS group_name, rg.ReaderGroupID AS group_id, tc.TimeCodeID, tc.TimeCodeName FROM [multiMAX].[Reporting].[CardHolderAccessRightsReaderGroups] rg " &
                "LEFT JOIN [multiMAX].[Reporting].[TimeCodes] tc ON tc.TimeCodeID = rg.TimeCodeID"
            RaiseLoggedEvent(sSql, Logging.LOG_TYPE.DEBUG)

            'Utility Class
            Dim dtGroups As DataTable = m_dbAMAG.GetDataTableBySQL(sSql, conn, Nothing, sErr)

            'now map Groups
            If Not dtGroups Is Nothing Then

                'LOOP THROUGH ITEMS IN READER GROUPS and add to XPE DataTable
                For Each drGroup As DataRow In dtGroups.Rows
                    ' A reader group granted under two time codes becomes two groups, for example
                    ' Lobby Always and Lobby Weekdays, told apart in AMAGMapGroups by the time
                    ' code in the id.
                    Dim sGroupNamePLUSTimeCodeName As String = NullToString(drGroup.Item("group_name"), "") & " " & NullToString(drGroup.Item("TimeCodeName"), "")
                    ' Column order is group_name, access_code_id, group_id, reader_id,
                    ' time_code_id, group_type_id. Missing ids become -1.
                    dt.Rows.Add(sGroupNamePLUSTimeCodeName, "", NullToInteger(drGroup.Item("group_id"), -1), "", NullToInteger(drGroup.Item("TimeCodeID"), -1), AMAGDataManager.GROUP_TYPE.GROUP_READERS)
                Next

                RaiseLoggedEvent("Downloaded " & dtGroups.Rows.Count & " Reader Groups", Logging.LOG_TYPE.INFORMATION)

            Else
                ' A failed section is only logged; the later sections still run and the returned
                ' table lacks that section's rows.
                RaiseLoggedEvent("Failed to get Reader Groups: " & sErr, Logging.LOG_TYPE.ERROR)
            End If

            'ACCESS CODES
            sSql = "SELECT a.[AccessCodeId], a.[AccessCodeName] FROM [multiMAX].[Reporting].[AccessCodes] a"
            RaiseLoggedEvent(sSql, Logging.LOG_TYPE.DEBUG)

            'Utility Class
            Dim dtAccessCodes As DataTable = m_dbAMAG.GetDataTableBySQL(sSql, conn, Nothing, "")

            If Not dtAccessCodes Is Nothing Then
                'LOOP THROUGH ITEMS IN ACCESS GROUPS and add to XPE DataTable
                For Each drAccessCode As DataRow In dtAccessCodes.Rows
                    ' Access codes carry no time code; the code id alone identifies the group.
                    dt.Rows.Add(NullToString(drAccessCode.Item("AccessCodeName"), ""), NullToString(drAccessCode.Item("AccessCodeId"), ""), "", "", "", AMAGDataManager.GROUP_TYPE.ACCESS_GROUP)
                Next
                RaiseLoggedEvent("Downloaded " & dtAccessCodes.Rows.Count & " Access Codes", Logging.LOG_TYPE.INFORMATION)

            Else
                RaiseLoggedEvent("Failed to get Access Codes: " & sErr, Logging.LOG_TYPE.ERROR)

            End If


            'USER READERS
            sSql = "SELECT DISTINCT c.ReaderID, c.TimeCodeID, (r.ReaderName + ' ' + t.TimeCodeName) as group_name FROM [multiMAX].[Reporting].[CardHolderAccessRightsReaders] c LEFT JOIN [multiMAX].[Reporting].[Readers] r ON r.ReaderID = c.ReaderID LEFT JOIN [multiMAX].[Reporting].[TimeCodes] t ON t.TimeCodeID = c.TimeCodeID "
            RaiseLoggedEvent(sSql, Logging.LOG_TYPE.DEBUG)

            'Utility Class
            Dim dtAccessGroupReaders As DataTable = m_dbAMAG.GetDataTableBySQL(sSql, conn, Nothing, sErr)

            If Not dtAccessGroupReaders Is Nothing Then
                For Each dr As DataRow In dtAccessGroupReaders.Rows
                    ' Names join the reader name and time code name, matching the
                    ' reader-plus-time-code id that AMAGMapGroups builds for this type.
                    dt.Rows.Add(NullToString(dr.Item("group_name"), ""), "", "", NullToInteger(dr.Item("ReaderID"), -1), NullToInteger(dr.Item("TimeCodeID"), -1), AMAGDataManager.GROUP_TYPE.USER_READER)
                Next

                RaiseLoggedEvent("Downloaded " & dtAccessGroupReaders.Rows.Count & " User Readers", Logging.LOG_TYPE.INFORMATION)

            Else
                RaiseLoggedEvent("Failed to get Access Groups: " & sErr, Logging.LOG_TYPE.ERROR)

            End If


        Catch ex As Exception
            RaiseLoggedEvent("Failed to get Groups: " & ex.Message, Logging.LOG_TYPE.ERROR)
        Finally
            If Not conn.State = ConnectionState.Closed Then conn.Close()
            If Not conn Is Nothing Then conn.Dispose()
        End Try

        Return dt

    End Function

    Private Function GetAmagReaders() As DataTable
        RaiseLoggedEvent("Downloading Readers", Logging.LOG_TYPE.INFORMATION)

        Dim dt As DataTable = Nothing
        Dim sErr As String = ""

        Dim conn As DbConnection = Nothing
        Try
            'Build the Connection String and Open the Database
            conn = m_dbAMAG.CreateDbConnection()
            conn.Open()

            'Build the SQL
            Dim sSQL As String = ""
            ' Aliases external_id and name are the columns AMAGMapReader reads.
            sSQL = "SELECT r.DeviceName as 'name', r.DeviceID as 'external_id' FROM [multiMAX].[dbo].[AllDevicesInfoView] r WHERE DeviceType = 82 "

            RaiseLoggedEvent("SQL: " & sSQL, Logging.LOG_TYPE.DEBUG)

            'Utility Class
            'Return the Data Table
            dt = m_dbAMAG.GetDataTableBySQL(sSQL, conn, Nothing, sErr)

            If Not dt Is Nothing Then
                RaiseLoggedEvent("Downloaded " & dt.Rows.Count & " Readers", Logging.LOG_TYPE.INFORMATION)
            Else
                RaiseLoggedEvent("Failed to download readers: " & sErr, Logging.LOG_TYPE.ERROR)
            End If

        Catch ex As Exception
            RaiseLoggedEvent("Failed to get Readers: " & ex.Message, Logging.LOG_TYPE.ERROR)
        Finally
            If Not conn.State = ConnectionState.Closed Then conn.Close()
            If Not conn Is Nothing Then conn.Dispose()
        End Try

        'return the table
        Return dt

    End Function

    Private Function GetAmagTimeCodes() As DataTable
        RaiseLoggedEvent("Downloading Time Codes", Logging.LOG_TYPE.INFORMATION)

        Dim dt As DataTable = Nothing
        Dim sErr As String = ""

        Dim conn As DbConnection = Nothing
        Try
            'Build the Connection String and Open the Database
            conn = m_dbAMAG.CreateDbConnection()
            conn.Open()

            'Build the SQL
            Dim sSQL As String = ""
            ' TimeCodeID and TimeCodeName are read under these names by AMAGMapTimeZones.
            sSQL = "SELECT t.TimeCodeID, t.TimeCodeName FROM [multiMAX].[Reporting].[TimeCodes] t"
            RaiseLoggedEvent(sSQL, Logging.LOG_TYPE.DEBUG)

            'Utility Class
            'Return the Data Table
            dt = m_dbAMAG.GetDataTableBySQL(sSQL, conn, Nothing, sErr)

            If Not dt Is Nothing Then
                RaiseLoggedEvent("Downloaded " & dt.Rows.Count & " Time Codes", Logging.LOG_TYPE.INFORMATION)
            Else
                RaiseLoggedEvent("Failed to get Time Codes: " & sErr, Logging.LOG_TYPE.ERROR)
            End If

        Catch ex As Exception
            RaiseLoggedEvent("Failed to get Readers: " & ex.Message, Logging.LOG_TYPE.ERROR)
        Finally
            If Not conn.State = ConnectionState.Closed Then conn.Close()
            If Not conn Is Nothing Then conn.Dispose()
        End Try

        'return the table
        Return dt

    End Function

    ''' <summary>
    ''' Merges the source's per-day rows into one row per time code and period, with a flag for each
    ''' weekday. Start and end are stored as today's date plus the minute offsets;
    ''' AMAGMapTimeZoneInterval parses them back, so only the time of day counts.
    ''' </summary>
    Private Function GetAMAGTimeCodeIntervals() As DataTable

        RaiseLoggedEvent("Downloading Time Code Intervals", Logging.LOG_TYPE.INFORMATION)

        Dim dtIntervals As DataTable = Nothing
        Dim dt As New DataTable

        dt.Columns.Add("start_time", GetType(String))
        dt.Columns.Add("end_time", GetType(String))
        dt.Columns.Add("TimeCodeID", GetType(Integer))
        dt.Columns.Add("TimePeriodID", GetType(Integer))
        dt.Columns.Add("monday", GetType(Boolean))
        dt.Columns.Add("tuesday", GetType(Boolean))
        dt.Columns.Add("wednesday", GetType(Boolean))
        dt.Columns.Add("thursday", GetType(Boolean))
        dt.Columns.Add("friday", GetType(Boolean))
        dt.Columns.Add("saturday", GetType(Boolean))
        dt.Columns.Add("sunday", GetType(Boolean))

        Dim sErr As String = ""

        Dim conn As DbConnection = Nothing
        Try
            'Build the Connection String and Open the Database
            conn = m_dbAMAG.CreateDbConnection()
            conn.Open()

            'Build the SQL
            Dim sSQL As String = ""
            ' The LEFT JOIN keeps time codes without intervals, which produce rows with NULL day
            ' and times.
            sSQL = "SELECT tcdi.DayOfWeek, tc.TimeCodeID, tc.TimeCodeName, tcdi.HourId as 'TimePeriodID', tcdi.StartTime, tcdi.StopTime FROM [multiMAX].[Reporting].[TimeCodes] tc LEFT JOIN [multiMAX].[Reporting].[TimeCodeDailyIntervals] tcdi ON tc.TimeCodeID = tcdi.TimeCodeID "

            'Utility Class
            'Return the Data Table
            dtIntervals = m_dbAMAG.GetDataTableBySQL(sSQL, conn, Nothing, sErr)

            If dtIntervals Is Nothing Then
                RaiseLoggedEvent("Failed to get Time Codes: " & sErr, Logging.LOG_TYPE.ERROR)
            Else
                RaiseLoggedEvent("Downloaded " & dtIntervals.Rows.Count & " Time Code Intervals", Logging.LOG_TYPE.INFORMATION)
            End If

            ' Rows are processed in query order. There is no ORDER BY, so which row of a period
            ' comes first is up to the database.
            If Not dtIntervals Is Nothing AndAlso dtIntervals.Rows.Count > 0 Then
                For Each dr As DataRow In dtIntervals.Rows

                    Dim bFound As Boolean = False
                    Dim sDay As String = GetAmagDayOfWeek(NullToInteger(dr("DayOfWeek"), -1))

                    ' Linear search for an existing row with the same time code and period. When
                    ' one is found, only its weekday flag is set, so the first row read fixes the
                    ' start and end times.
                    For i As Integer = 0 To dt.Rows.Count - 1
                        Dim drInterval As DataRow = dt.Rows(i)

                        If (dr("TimePeriodID") = drInterval("TimePeriodID") And dr("TimeCodeID") = drInterval("TimeCodeID")) Then
                            bFound = True
                            If String.IsNullOrEmpty(sDay) Then
                                Exit For
                            Else
                                drInterval(sDay) = True
                                Exit For
                            End If
                        End If
                    Next

                    If Not bFound Then
                        Dim dtNow As DateTime = DateTime.Now()
                        ' Midnight of today; start and stop are minute offsets from it.
                        Dim dtNowMidnight As DateTime = New DateTime(dtNow.Year,
                             dtNow.Month,
                             dtNow.Day)
                        Dim newInterval As DataRow = dt.NewRow

                        ' Example: StartTime 480 and StopTime 1020 give 08:00 and 17:00. A NULL
                        ' StartTime becomes -1 minute, that is 23:59 on the day before.
                        newInterval("start_time") = dtNowMidnight.AddMinutes(NullToInteger(dr("StartTime"), -1))
                        Dim iEndTime As Integer = NullToInteger(dr("StopTime"), -1)
                        ' A NULL or negative stop becomes midnight, and 1440 (24 hours) is stored
                        ' as 23:59:59 so the end stays on the same day.
                        If iEndTime < 0 Then iEndTime = 0
                        If iEndTime = 1440 Then
                            newInterval("end_time") = dtNowMidnight.AddMinutes(iEndTime).AddSeconds(-1)
                        Else
                            newInterval("end_time") = dtNowMidnight.AddMinutes(iEndTime)
                        End If
                        newInterval("TimeCodeID") = dr("TimeCodeID")
                        newInterval("TimePeriodID") = dr("TimePeriodID")
                        ' A day number that GetAmagDayOfWeek does not know still creates the row,
                        ' with no day flag set.
                        If Not String.IsNullOrEmpty(sDay) Then
                            newInterval(sDay) = True
                        End If

                        dt.Rows.Add(newInterval)

                    End If

                Next
            End If

        Catch ex As Exception
            RaiseLoggedEvent("Failed to get time codes: " & GetExceptionText(ex), Logging.LOG_TYPE.ERROR)

        Finally
            If Not conn.State = ConnectionState.Closed Then conn.Close()
            If Not conn Is Nothing Then conn.Dispose()

        End Try


        'return the table
        Return dt

    End Function

    ''' <summary>
    ''' Flattens four kinds of reader rights into rows of (access code, group, reader, time
    ''' code, type), all typed as strings but the type, an Integer as in the groups' table.
    ''' </summary>
    Private Function GetAmagGroupsReaders() As DataTable
        RaiseLoggedEvent("Downloading GroupsReaders", Logging.LOG_TYPE.INFORMATION)

        Dim dt As DataTable = New DataTable

        dt.Columns.Add("access_code_id")
        dt.Columns.Add("group_id")
        dt.Columns.Add("reader_id")
        dt.Columns.Add("time_code_id")
        dt.Columns.Add("group_type_id", GetType(Integer))

        Dim sErr As String = ""
        Dim conn As DbConnection = Nothing


        Try
            'Build the Connection String and Open the Database
            conn = m_dbAMAG.CreateDbConnection()
            conn.Open()


            'ACCESS GROUP READER GROUPS
            '--------------------------------------------
            Dim sSql As String = "SELECT DISTINCT rg.ReaderGroupName, rg.ReaderGroupID, crgx.TimeCodeID, rt.ReaderID " &
                "FROM [multiMAX].[Reporting].[ReaderGroups] rg " &
                " LEFT JOIN [multiMAX].[Reporting].[CardHolderAccessRightsReaderGroups] crgx ON crgx.ReaderGroupID = rg.ReaderGroupID " &
                " LEFT JOIN [multiMAX].[Reporting].[ReaderByReaderGroups] rgrx ON rgrx.ReaderGroupId = rg.ReaderGroupId" &
                " LEFT JOIN  [multiMAX].[Reporting].[Readers] rt ON rt.ReaderID = rgrx.ReaderID " &
                " "



            RaiseLoggedEvent("SQL: " & sSql, Logging.LOG_TYPE.DEBUG)

            'Utility Class
            Dim dt2 As DataTable = m_dbAMAG.GetDataTableBySQL(sSql, conn, Nothing, sErr)

            ' Each section fails on its own: a failure is logged, its rows are missing, and the
            ' returned table still counts as a success to UpdateGenericTable.
            If dt2 IsNot Nothing Then


                ' Every reader in each reader group, once per time code the group is granted with.
                ' A group with no readers or no grant gives -1 for the missing ids.
                For Each dr As DataRow In dt2.Rows
                    dt.Rows.Add("", NullToInteger(dr.Item("ReaderGroupID"), -1), NullToInteger(dr.Item("ReaderID"), -1), NullToInteger(dr.Item("TimeCodeID"), -1), GROUP_TYPE.GROUP_READERS)
                Next

                RaiseLoggedEvent("Downloaded " & dt2.Rows.Count & " Readers Reader Groups", Logging.LOG_TYPE.INFORMATION)
            Else
                RaiseLoggedEvent("Failed to get Readers Reader Groups: " & sErr, Logging.LOG_TYPE.ERROR)
            End If

            ''ACCESS GROUP ACCESS CODES READER GROUPS
            ''-------------------------------------------------
            sSql = "SELECT rrg.ReaderID, ac.AccessCodeId, ag.TimeCodeId, rrg.ReaderGroupId FROM [multiMAX].[Reporting].[AccessCodes] ac " &
                " LEFT JOIN [multiMAX].[Reporting].[AccessCodesReaderGroups] ag ON ag.AccessCodeId = ac.AccessCodeId " &
                " LEFT JOIN [multiMAX].[Reporting].[ReaderByReaderGroups] rrg ON rrg.ReaderGroupId = ag.ReaderGroupId" &
                " WHERE rrg.ReaderID Is Not NULL ORDER BY ac.AccessCodeId"


            RaiseLoggedEvent("SQL: " & sSql, Logging.LOG_TYPE.DEBUG)

            'Utility Class
            Dim dtAuthCodeGroupReaderRights As DataTable = m_dbAMAG.GetDataTableBySQL(sSql, conn, Nothing, sErr)
            If dtAuthCodeGroupReaderRights IsNot Nothing Then


                ' Readers reached through an access code's reader groups. The reader group id is
                ' kept in the row, but AMAGMapGroupReaders builds the access-group id from the
                ' code alone.
                For Each dr As DataRow In dtAuthCodeGroupReaderRights.Rows
                    'GROUP and READER and MAJOR and MINOR
                    dt.Rows.Add(NullToInteger(dr.Item("AccessCodeId"), -1), NullToInteger(dr.Item("ReaderGroupId"), -1), NullToInteger(dr.Item("ReaderID"), -1), NullToInteger(dr.Item("TimeCodeId"), -1), GROUP_TYPE.ACCESS_GROUP)
                Next

                RaiseLoggedEvent("Downloaded " & dtAuthCodeGroupReaderRights.Rows.Count & " Access Groups Reader Groups", Logging.LOG_TYPE.INFORMATION)
            Else
                RaiseLoggedEvent("Failed to get Access Groups Reader Groups: " & sErr, Logging.LOG_TYPE.ERROR)
            End If


            'ACCESS GROUP READERS
            '---------------------------------------------
            sSql = "SELECT acr.ReaderId, ac.AccessCodeId, acr.TimeCodeId FROM [multiMAX].[Reporting].[AccessCodes] ac" &
                " LEFT JOIN [multiMAX].[Reporting].[AccessCodesReaders] acr ON acr.AccessCodeId = ac.AccessCodeId" &
                " WHERE acr.ReaderID Is Not NULL ORDER BY ac.AccessCodeId "

            RaiseLoggedEvent("SQL: " & sSql, Logging.LOG_TYPE.DEBUG)

            ''Utility Class
            Dim dtAuthCodeReaderRights As DataTable = m_dbAMAG.GetDataTableBySQL(sSql, conn, Nothing, "")

            If dtAuthCodeReaderRights IsNot Nothing Then


                ' Readers granted to an access code directly, with no reader group.
                For Each dr As DataRow In dtAuthCodeReaderRights.Rows
                    'GROUP and READER and MAJOR and MINOR
                    dt.Rows.Add(NullToInteger(dr.Item("AccessCodeId"), -1), "", NullToInteger(dr.Item("ReaderID"), -1), NullToInteger(dr.Item("TimeCodeId"), -1), GROUP_TYPE.ACCESS_GROUP)
                Next

                RaiseLoggedEvent("Downloaded " & dtAuthCodeReaderRights.Rows.Count & " Access Groups Reader Access Group", Logging.LOG_TYPE.INFORMATION)
            Else
                RaiseLoggedEvent("Failed to get Access Groups Reader Access Group: " & sErr, Logging.LOG_TYPE.ERROR)
            End If

            'Access Groups - USER READERS
            'get the user ( computer icon) readers
            sSql = "SELECT DISTINCT c.TimeCodeID, c.ReaderID FROM [multiMAX].[Reporting].[CardHolderAccessRightsReaders] c " &
                " "

            'Utility Class
            Dim dtUsersReaders As DataTable = m_dbAMAG.GetDataTableBySQL(sSql, conn, Nothing, "")

            If Not dtUsersReaders Is Nothing Then
                ' Per-reader grants become USER_READER rows keyed by reader and time code, the
                ' same pair AMAGMapGroups uses for that group kind.
                For Each dr As DataRow In dtUsersReaders.Rows
                    dt.Rows.Add("", "", NullToInteger(dr.Item("ReaderID"), -1), NullToInteger(dr.Item("TimeCodeID"), -1), GROUP_TYPE.USER_READER)
                Next
            End If

        Catch ex As Exception
            RaiseLoggedEvent("Failed to get Readers: " & ex.Message, Logging.LOG_TYPE.ERROR)
        Finally
            If Not conn.State = ConnectionState.Closed Then conn.Close()
            If Not conn Is Nothing Then conn.Dispose()
        End Try

        Return dt

    End Function

    ''' <summary>
    ''' Lists each cardholder's membership in the three kinds of groups. Rows are shaped like those
    ''' of GetAmagGroups plus user_id, the source CardID, so AMAGMapGroupsUsers can rebuild the same
    ''' group ids.
    ''' </summary>
    Private Function GetAmagGroupsUsers(Optional bPartial As Boolean = False, Optional lsCardIds As List(Of String) = Nothing) As DataTable
        RaiseLoggedEvent("Downloading GroupsUsers", Logging.LOG_TYPE.INFORMATION)

        Dim dt As DataTable = New DataTable
        dt.Columns.Add("user_id")
        dt.Columns.Add("access_code_id")
        dt.Columns.Add("group_id")
        dt.Columns.Add("reader_id")
        dt.Columns.Add("time_code_id")
        dt.Columns.Add("group_type_id", GetType(Integer))
        Dim sErr As String = ""
        Dim conn As DbConnection = Nothing


        Try

            Dim dtAccessCodesGroups As DataTable
            Dim dtReadersGroups As DataTable

            Dim sSqlWhere As String = ""
            ' Partial pulls select the changed cardholders. Ids made of the prefix and 12 and 7
            ' give " WHERE CardID IN(12,7)", and an empty list gives IN(null).
            If bPartial Then

                sSqlWhere = " WHERE CardID IN("

                For Each sId As String In lsCardIds
                    sSqlWhere = sSqlWhere & RemoveDMPrefix(sId) & ","
                Next

                If lsCardIds.Count > 0 Then
                    sSqlWhere = sSqlWhere.TrimEnd(",")
                Else
                    sSqlWhere = sSqlWhere & "null"
                End If

                sSqlWhere = sSqlWhere & ")"

            Else

                sSqlWhere = " WHERE (1=1)"

            End If
            ' GetWhere appends the badge filters to either form. All three queries alias their
            ' table ch, which GetWhere's ch.CardID clause needs.
            GetWhere(sSqlWhere)

            'Build the Connection String and Open the Database
            conn = m_dbAMAG.CreateDbConnection()
            conn.Open()


            'multiMAX.Reporting.CardHolderAccessRightsAccessCodes
            'get the user (key icon) accessgroups
            Dim sSql As String = ""
            sSql = "SELECT ch.AccessCodeID, ch.CardID FROM [multiMAX].[Reporting].[CardHolderAccessRightsAccessCodes] ch "
            sSql = sSql & sSqlWhere
            RaiseLoggedEvent("SQL: " & sSql, Logging.LOG_TYPE.DEBUG)

            dtAccessCodesGroups = m_dbAMAG.GetDataTableBySQL(sSql, conn, Nothing, sErr)

            'multiMAX.Reporting.CardHolderAccessRightsReaderGroups
            'get the user (key icon) readergroups
            sSql = "SELECT ch.ReaderGroupID, ch.CardID, ch.TimeCodeID FROM [multiMAX].[Reporting].[CardHolderAccessRightsReaderGroups] ch "
            sSql = sSql & sSqlWhere
            RaiseLoggedEvent("SQL: " & sSql, Logging.LOG_TYPE.DEBUG)

            dtReadersGroups = m_dbAMAG.GetDataTableBySQL(sSql, conn, Nothing, sErr)

            ' A failed query is only logged and its rows are missing; the returned table still
            ' counts as a success to UpdateGroupsUsers.
            If dtAccessCodesGroups IsNot Nothing Then


                If dtAccessCodesGroups.Rows.Count > 0 Then
                    For Each dr As DataRow In dtAccessCodesGroups.Rows
                        ' Access-code memberships carry no time code.
                        dt.Rows.Add(NullToInteger(dr.Item("CardID"), -1), NullToInteger(dr.Item("AccessCodeID"), -1), "", "", "", GROUP_TYPE.ACCESS_GROUP)
                    Next

                    RaiseLoggedEvent("Downloaded " & dtAccessCodesGroups.Rows.Count & " Card Holder Access Groups", Logging.LOG_TYPE.INFORMATION)
                End If
            Else
                RaiseLoggedEvent("Failed to get GroupsUsers AccessGroups: " & sErr, Logging.LOG_TYPE.ERROR)
            End If

            If dtReadersGroups IsNot Nothing Then
                If dtReadersGroups.Rows.Count > 0 Then
                    For Each dr As DataRow In dtReadersGroups.Rows
                        dt.Rows.Add(NullToInteger(dr.Item("CardID"), -1), "", NullToInteger(dr.Item("ReaderGroupID"), -1), "", NullToInteger(dr.Item("TimeCodeID"), -1), GROUP_TYPE.GROUP_READERS)
                    Next
                End If
                RaiseLoggedEvent("Downloaded " & dtReadersGroups.Rows.Count & " Card Holder Reader Groups", Logging.LOG_TYPE.INFORMATION)
            Else
                RaiseLoggedEvent("Failed to get GroupsUsers ReaderGroups: " & sErr, Logging.LOG_TYPE.ERROR)
            End If


            'multiMAX.Reporting.CardHolderAccessRightsReaders
            'get the user (computer icon) readers
            sSql = "SELECT DISTINCT ch.TimeCodeID, ch.ReaderID, ch.CardId FROM [multiMAX].[Reporting].[CardHolderAccessRightsReaders] ch "
            sSql = sSql & sSqlWhere
            Dim dtHolderReaders As DataTable = m_dbAMAG.GetDataTableBySQL(sSql, conn, Nothing, sErr)

            If dtHolderReaders IsNot Nothing Then
                If dtHolderReaders.Rows.Count > 0 Then
                    For Each dr As DataRow In dtHolderReaders.Rows
                        dt.Rows.Add(NullToInteger(dr.Item("CardId"), -1), "", "", NullToInteger(dr.Item("ReaderID"), -1), NullToInteger(dr.Item("TimeCodeID"), -1), GROUP_TYPE.USER_READER)
                    Next
                End If
                RaiseLoggedEvent("Downloaded " & dtHolderReaders.Rows.Count & " Card Holder/Readers", Logging.LOG_TYPE.INFORMATION)
            Else
                RaiseLoggedEvent("Failed to get Users Readers: " & sErr, Logging.LOG_TYPE.ERROR)
            End If


        Catch ex As Exception
            RaiseLoggedEvent("Failed to Get Amag Groups Users: " & vbCrLf &
                ex.Message, Logging.LOG_TYPE.ERROR)
        Finally
            If Not conn Is Nothing Then
                If Not conn.State = ConnectionState.Closed Then conn.Close()
                conn.Dispose()
            End If
        End Try

        Return dt

    End Function


    ''' <summary>
    ''' Maps the source day number to the weekday column name used in GetAMAGTimeCodeIntervals.
    ''' Unknown numbers give an empty string.
    ''' </summary>
    Private Function GetAmagDayOfWeek(ByVal iAmagDayOfWeek As Integer) As String
        Dim sDay As String = ""

        Select Case iAmagDayOfWeek
            Case modAMAGDataManagerEnums.DayOfWeeks.MONDAY
                sDay = "monday"
            Case modAMAGDataManagerEnums.DayOfWeeks.TUESDAY
                sDay = "tuesday"
            Case modAMAGDataManagerEnums.DayOfWeeks.WEDNESDAY
                sDay = "wednesday"
            Case modAMAGDataManagerEnums.DayOfWeeks.THURSDAY
                sDay = "thursday"
            Case modAMAGDataManagerEnums.DayOfWeeks.FRIDAY
                sDay = "friday"
            Case modAMAGDataManagerEnums.DayOfWeeks.SATURDAY
                sDay = "saturday"
            Case modAMAGDataManagerEnums.DayOfWeeks.SUNDAY
                sDay = "sunday"
            Case Else
                sDay = ""
        End Select

        Return sDay

    End Function

    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a quoted SQL literal; it's becomes it''s.
    ''' Nothing becomes an empty string.
    ''' </summary>
    Private Function SqlTextLiteral(ByVal sValue As String) As String
        If sValue Is Nothing Then
            Return ""
        End If
        Return sValue.Replace("'", "''")
    End Function

    ''' <summary>
    ''' The prefixed source id is the key AMAGMapUser looks companies up by, and the value
    ''' AddActivity strips back to a number for CompanyID.
    ''' </summary>
    Public Function AMAGMapCompany(ByVal dr As DataRow) As CompanyData

        Dim Company As New CompanyData

        'ID Field is new prefix and AMAG's company external ID
        Company.external_id = GetExternalIDPrefix() & dr.Item("external_id")

        'Map Fields
        Company.name = dr.Item("name")

        Return Company

    End Function

    ''' <summary>
    ''' Maps the reader's current row to a user. AMAGMapPicture reads the same row, so the reader
    ''' must not be advanced between the two calls.
    ''' </summary>
    Public Function AMAGMapUser(ByVal rdr As DbDataReader, htCompanies As Hashtable) As UserData

        Dim user As New UserData

        ' The company is set only when the source id is 0 or more and its prefixed id is in the
        ' local company map; otherwise company_id keeps its default.
        If NullToInteger(rdr.Item("CompanyID"), -1) > -1 AndAlso htCompanies.ContainsKey(GetExternalIDPrefix() & NullToString(rdr.Item("CompanyID"), "")) Then
            user.company_id = htCompanies(GetExternalIDPrefix() & NullToString(rdr.Item("CompanyID"), ""))
        End If

        user.is_visitor = NullToBoolean(rdr.Item("Visitor"))
        ' Visitors keep their source status in external_data. UpdateBadges reads it back from the
        ' local users, and AMAGMapBadge turns 0, 2 and 5 into invalid reasons.
        If user.is_visitor Then user.external_data = NullToInteger(rdr.Item("Status"), -1)

        ' The prefixed CardID is the user key that badges, pictures and group memberships refer
        ' to.
        user.external_id = GetExternalIDPrefix() & NullToInteger(rdr.Item("CardID"), -1)

        user.first_name = NullToString(rdr.Item("FirstName"), "")
        user.last_name = NullToString(rdr.Item("LastName"), "")
        user.mi = NullToString(rdr.Item("InitLet"), "")

        'Custom Fields
        Dim htCustomFields As New Hashtable
        Dim sField As String = ""

        Try

            If Not customUserFields Is Nothing AndAlso customUserFields.Count > 0 Then

                ' Each key is a source column name and each value a target. A value containing
                ' (UDF is a numbered user-defined field; anything else is a named field handed to
                ' SetUserCustomField.
                For Each key As String In customUserFields.Keys

                    sField = key

                    Dim customField As String = customUserFields.Item(key)

                    If Not String.IsNullOrEmpty(key) AndAlso Not String.IsNullOrEmpty(customField) Then


                        If customField.Contains("(UDF") Then


                            Dim UDFText As String = ParseUDFText(customField)


                            If Not String.IsNullOrEmpty(UDFText) Then

                                Dim i As Integer = -1
                                ' TryParse leaves 0 when ParseUDFText returns something that is
                                ' not a number, so such fields land at index 0.
                                Integer.TryParse(UDFText, i)

                                Dim data As Object = rdr(key)

                                ' Empty values are left out of the numbered fields, while named
                                ' fields are set even when empty.
                                If Not data Is Nothing AndAlso Not String.IsNullOrEmpty(NullToString(data, "")) Then
                                    htCustomFields(i) = data
                                End If

                            End If

                        Else

                            Dim data As Object = rdr(key)

                            If Not data Is Nothing Then
                                SetUserCustomField(GetType(UserData), user, customField, data.ToString())
                            End If

                        End If
                    End If
                Next

            End If

            If htCustomFields.Count > 0 Then
                user.htCustomFields = htCustomFields
            End If

        Catch ex As Exception
            ' A missing column stops the remaining custom fields for this user only; the user is
            ' still returned and synced.
            Me.RaiseLoggedEvent("Failed to set Custom field for user: " & user.id & ". " & sField & " field may not exist. Please Check AMAG database view columns to verify that field exists", Logging.LOG_TYPE.ERROR)
        End Try


        Return user
    End Function

    ''' <summary>
    ''' Returns Nothing when the row has no image; otherwise the picture takes the same prefixed
    ''' CardID key as its user.
    ''' </summary>
    Public Function AMAGMapPicture(ByVal rdr As DbDataReader) As PictureData
        Dim pic As PictureData = Nothing

        'we are given external id
        If Not IsDBNull(rdr.Item("FaceImage")) Then

            Dim sExternal As String = NullToInteger(rdr.Item("CardID"), -1)

            pic = New PictureData

            '.external_id is the prefix plus amag's externalID
            pic.external_id = GetExternalIDPrefix() & sExternal

            '.picture is the picture from the db it is in binary format
            pic.picture = CType(rdr("FaceImage"), Byte())

            'This is the single visual appearance we have been using to identify a person in print and the monitor stations on our device
            'It should match what is on the monitor screen and on devices
            pic.employee_no = NullToInteger(rdr.Item("CardID"), -1)

        End If

        Return pic

    End Function

    ''' <summary>
    ''' Maps one card row to a badge: unsigned number conversion, optional custom format, dates, the
    ''' link to the local user, and an invalid reason when the card or visitor is not usable.
    ''' </summary>
    Public Function AMAGMapBadge(ByVal dr As DataRow, ByVal htUsers As Hashtable) As BadgeData

        ' Badge external ids are the prefix plus CardInfoID.
        Dim sExternal As String = NullToInteger(dr.Item("external_id"), -1)
        Dim bdg As New BadgeData

        'we get to id from the DB so we put it into
        'Badge.external_id to be used to identify this record during the business process
        bdg.external_id = GetExternalIDPrefix() & sExternal

        'Badge.badge_no is a string - the actual badge number in decimal format. If you a hex key, then expand the sCardNumber string value here.



        Dim lBadgeNo As Long = NullToInteger(dr.Item("badge_no"), -1)
        Dim sFormattedBadgeNumer As String = ""
        ' Negative card numbers are read back as unsigned 32-bit values. -1294967296 becomes
        ' 3000000000, reversing the conversion in GetCardholdersPartial, and a NULL number, read
        ' as -1, becomes 4294967295.
        If lBadgeNo < 0 Then
            'convert to unsinged
            Try
                sFormattedBadgeNumer = BitConverter.ToUInt32(BitConverter.GetBytes(lBadgeNo), 0).ToString()
            Catch ex As Exception
                RaiseLoggedEvent("Failed to convert signed badge number to unsigned badge number", Logging.LOG_TYPE.ERROR)
                sFormattedBadgeNumer = NullToString(dr.Item("badge_no"), "")
            End Try
        Else
            sFormattedBadgeNumer = lBadgeNo.ToString()
        End If

        ' A -1 entry, when present, applies to every card format and takes precedence over an
        ' entry for the card's own format.
        If m_bUseCustomFormat AndAlso Not m_htCustomFormats Is Nothing AndAlso ((m_htCustomFormats.ContainsKey(NullToInteger(dr.Item("CardFormat"), -1))) Or m_htCustomFormats.ContainsKey(-1)) Then
            Dim strFormat As String = ""
            If m_htCustomFormats.ContainsKey(-1) Then
                strFormat = m_htCustomFormats.Item(-1)
            Else
                strFormat = m_htCustomFormats.Item(NullToInteger(dr.Item("CardFormat"), -1))
            End If

            'Number Format Parameters
            If strFormat.Contains("%CARD_NUMBER_DIGITS=") Then
                ' Digit tokens are resolved first, each replaced by its value left-padded with
                ' zeros. The format %CUSTOMER_CODE_DIGITS=3%%CARD_NUMBER_DIGITS=6% with customer
                ' code 12 and card 3456 gives 012003456.
                strFormat = SetNumberOfDigits("%CARD_NUMBER_DIGITS=", strFormat, sFormattedBadgeNumer)
            End If
            If strFormat.Contains("%CUSTOMER_CODE_DIGITS=") Then
                strFormat = SetNumberOfDigits("%CUSTOMER_CODE_DIGITS=", strFormat, NullToString(dr.Item("customer_code_number"), ""))
            End If
            If strFormat.Contains("%IDS_CODE_DIGITS=") Then
                strFormat = SetNumberOfDigits("%IDS_CODE_DIGITS=", strFormat, NullToString(dr.Item("IDSCode"), ""))
            End If
            If strFormat.Contains("%PIN_DIGITS=") Then
                strFormat = SetNumberOfDigits("%PIN_DIGITS=", strFormat, NullToString(dr.Item("PINNumber"), ""))
            End If
            If strFormat.Contains("%AGENCY_CODE_DIGITS=") Then
                strFormat = SetNumberOfDigits("%AGENCY_CODE_DIGITS=", strFormat, NullToString(dr.Item("AgencyCode"), ""))
            End If
            If strFormat.Contains("%CREDENTIAL_SERIES_DIGITS=") Then
                strFormat = SetNumberOfDigits("%CREDENTIAL_SERIES_DIGITS=", strFormat, NullToString(dr.Item("CredentialSeriesCode"), ""))
            End If
            If strFormat.Contains("%ORGANIZATION_CATEGORY_DIGITS=") Then
                strFormat = SetNumberOfDigits("%ORGANIZATION_CATEGORY_DIGITS=", strFormat, NullToString(dr.Item("OrganisationCategory"), ""))
            End If
            If strFormat.Contains("%CREDENTIAL_NUMBER_DIGITS=") Then
                strFormat = SetNumberOfDigits("%CREDENTIAL_NUMBER_DIGITS=", strFormat, NullToString(dr.Item("CredentialNumber"), ""))
            End If
            If strFormat.Contains("%INDIVIDUAL_CREDENTIAL_ISSUE_DIGITS=") Then
                strFormat = SetNumberOfDigits("%INDIVIDUAL_CREDENTIAL_ISSUE_DIGITS=", strFormat, NullToString(dr.Item("ExternalCardIssueLevel"), ""))
            End If
            If strFormat.Contains("%ORGANIZATION_IDENTIFIER_DIGITS=") Then
                strFormat = SetNumberOfDigits("%ORGANIZATION_IDENTIFIER_DIGITS=", strFormat, NullToString(dr.Item("OrganisationIdentifier"), ""))
            End If
            If strFormat.Contains("%SYSTEM_CODE_DIGITS=") Then
                strFormat = SetNumberOfDigits("%SYSTEM_CODE_DIGITS=", strFormat, NullToString(dr.Item("SystemCode"), ""))
            End If
            If strFormat.Contains("%PERSON_IDENTIFIER_DIGITS=") Then
                strFormat = SetNumberOfDigits("%PERSON_IDENTIFIER_DIGITS=", strFormat, NullToString(dr.Item("PersonIdentifier"), ""))
            End If
            If strFormat.Contains("%PERSON_ORGANIZATION_ASSOCIATION_DIGITS=") Then
                strFormat = SetNumberOfDigits("%PERSON_ORGANIZATION_ASSOCIATION_DIGITS=", strFormat, NullToString(dr.Item("OrganisationAssociation"), ""))
            End If

            'Values to be inserted into the Badge Format
            strFormat = strFormat.Replace("%CARD_NUMBER%", sFormattedBadgeNumer)
            ' Plain tokens insert values without padding. Each column is read even when its token
            ' is absent, so every one of them must exist in the row.
            strFormat = strFormat.Replace("%CUSTOMER_CODE%", NullToString(dr.Item("customer_code_number"), ""))
            strFormat = strFormat.Replace("%IDS_CODE%", NullToString(dr.Item("IDSCode"), ""))
            strFormat = strFormat.Replace("%PIN%", NullToString(dr.Item("PINNumber"), ""))
            strFormat = strFormat.Replace("%AGENCY_CODE%", NullToString(dr.Item("AgencyCode"), ""))
            strFormat = strFormat.Replace("%CREDENTIAL_SERIES%", NullToString(dr.Item("CredentialSeriesCode"), ""))
            strFormat = strFormat.Replace("%ORGANIZATION_CATEGORY%", NullToString(dr.Item("OrganisationCategory"), ""))
            strFormat = strFormat.Replace("%CREDENTIAL_NUMBER%", NullToString(dr.Item("CredentialNumber"), ""))
            strFormat = strFormat.Replace("%INDIVIDUAL_CREDENTIAL_ISSUE%", NullToString(dr.Item("ExternalCardIssueLevel"), ""))
            strFormat = strFormat.Replace("%ORGANIZATION_IDENTIFIER%", NullToString(dr.Item("OrganisationIdentifier"), ""))
            strFormat = strFormat.Replace("%SYSTEM_CODE%", NullToString(dr.Item("SystemCode"), ""))
            strFormat = strFormat.Replace("%PERSON_IDENTIFIER%", NullToString(dr.Item("PersonIdentifier"), ""))
            strFormat = strFormat.Replace("%PERSON_ORGANIZATION_ASSOCIATION%", NullToString(dr.Item("OrganisationAssociation"), ""))

            bdg.badge_no = strFormat
        Else
            bdg.badge_no = sFormattedBadgeNumer
        End If

        ' Dates are written as text; the F specifiers drop trailing zero fractions.
        bdg.activation_date = NullToDate(dr.Item("activation_date")).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF")
        bdg.expiration_date = NullToDate(dr.Item("expiration_date")).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF")
        ' facility_code, external_data and external_data_2 are the values AddActivity later puts
        ' into its templates. external_data_2 keeps the raw source card number, before unsigned
        ' conversion and formatting.
        bdg.facility_code = NullToInteger(dr.Item("customer_code_number"), -1)
        bdg.external_data = NullToInteger(dr.Item("CardIssueLevel"), -1)
        bdg.external_data_2 = NullToString(dr.Item("badge_no"), "")

        ' Looked up once per instance, and the first non-deleted badge type found is used for
        ' every badge.
        If m_defaultBadgeType < 0 Then
            m_defaultBadgeType = g_dbConn.ExecuteScalarQuery("SELECT id FROM badge_types WHERE deleted_at IS NULL LIMIT 1", "", Nothing, Nothing, "")
        End If

        bdg.badge_type_id = m_defaultBadgeType

        Dim uID As String = ""
        Dim xpeUserId As String = GetExternalIDPrefix() & NullToInteger(dr.Item("user_id"), -1)

        ' The user key is the prefixed source CardID, looked up in the map built by UpdateBadges.
        ' An unknown user gives user_id -1 and no visitor status.
        If htUsers.ContainsKey(xpeUserId) Then
            Dim usr As KeyValuePair(Of String, String) = htUsers(xpeUserId)
            bdg.user_id = usr.Key
            uID = usr.Value
        Else
            bdg.user_id = -1
        End If

        Dim iUID As Integer

        If Not String.IsNullOrEmpty(uID) Then
            ' external_data has to be empty or an integer. Anything else throws here, and
            ' UpdateBadges reports the whole badge pull as failed.
            iUID = Integer.Parse(uID)
        Else
            iUID = -1
        End If


        ' Only inactive cards get a card reason. The generic inactive text comes first and is
        ' replaced by the first listed cause that applies, so a card that is both lost and expired
        ' reads LOST.
        If dr.Item("Inactive") = True Then
            bdg.invalid = "INACTIVE BADGE " & NullToDate(dr.Item("inactive_date_time")).ToShortDateString

            If dr.Item("Lost") = True Then
                bdg.invalid = "LOST"
            ElseIf dr.Item("StopBadge") = True Then
                bdg.invalid = "STOPPED"
            ElseIf dr.Item("ForcedInactive") = True Then
                bdg.invalid = "Forced Inactive"
            ElseIf NullToInteger(dr.Item("card_usage_remaining"), -1) = 0 Then
                bdg.invalid = "Limit Reached"
            ElseIf dr.Item("IndividualForcedInactive") = True Then
                bdg.invalid = "Forced Inactive"
            ElseIf NullToDate(dr.Item("expiration_date")) < Date.Now Then
                bdg.invalid = "EXPIRATION DATE EXCEEDED: " & NullToDate(dr.Item("expiration_date")).ToShortDateString
            ElseIf NullToDate(dr.Item("inactive_date_time")) < Date.Now Then
                bdg.invalid = "INVALID DATE EXCEEDED: " & NullToDate(dr.Item("inactive_date_time")).ToShortDateString
            End If
        End If

        ' Visitor status comes last and overrides any card reason; statuses other than 0, 2 and 5
        ' change nothing.
        If Not iUID = -1 Then
            If iUID = 0 Then
                bdg.invalid = "Visitor Pending Entry"
            ElseIf iUID = 2 Then
                bdg.invalid = "Visitor Inactive"
            ElseIf iUID = 5 Then
                bdg.invalid = "STOPPED"
            End If
        End If

        Return bdg

    End Function

    ''' <summary>
    ''' Replaces the first token made of sFind, a digit count and a closing % with sValue padded to
    ''' that many digits. The token must end with %.
    ''' </summary>
    Private Function SetNumberOfDigits(ByVal sFind As String, ByVal sIn As String, ByVal sValue As String) As Object

        'Value -> %CARD_NUMBER_DIGITS=7% SETS the Maximum Length of (7) for Card Numbers
        'If the Card Number is shorter, it pads the value with '0'

        'Get the Position of sFind in sIn
        Dim iStartPosition As Integer = sIn.IndexOf(sFind)
        Dim iStartPadding As Integer = iStartPosition + sFind.Length
        Dim iEndPadding As Integer = sIn.IndexOf("%", iStartPadding)

        Dim iPaddingLenth As Integer = iEndPadding - iStartPadding
        ' Val reads the leading number, so 7 gives 7 and a non-number gives 0, which pads nothing.
        ' A value longer than the count is never cut.
        Dim iNumberOfDigits As Integer = Val(sIn.Substring(iStartPadding, iPaddingLenth))

        ' Example: sIn A%CARD_NUMBER_DIGITS=7%B with sValue 1234 gives start 1, count text 7,
        ' token %CARD_NUMBER_DIGITS=7%, and result A0001234B. Replace swaps every identical copy
        ' of the token.
        Dim sCardNumberFormatLength As String = sIn.Substring(iStartPosition, (iEndPadding - iStartPosition) + 1)

        sValue = sValue.PadLeft(iNumberOfDigits, "0")

        sIn = sIn.Replace(sCardNumberFormatLength, sValue)

        Return sIn

    End Function

    ''' <summary>
    ''' Builds the group's external id by its kind: access code 6 gives prefix + 6, reader group 4
    ''' under time code 2 gives prefix + _4_2, and reader 9 under time code 3 gives prefix + 9__3.
    ''' AMAGMapGroupReaders and AMAGMapGroupsUsers rebuild these ids, so all three formats must stay
    ''' identical across the three functions.
    ''' </summary>
    Public Function AMAGMapGroups(ByVal dr As DataRow) As GroupData
        Dim Group As New GroupData
        'Map Fields
        Group.name = NullToString(dr.Item("group_name"), "")
        ' A row whose type matches no case leaves the external id unset.
        Select Case (dr.Item("group_type_id"))
            Case AMAGDataManager.GROUP_TYPE.ACCESS_GROUP
                Group.external_id = GetExternalIDPrefix() & NullToString(dr.Item("access_code_id"), "")

            Case AMAGDataManager.GROUP_TYPE.GROUP_READERS
                Group.external_id = GetExternalIDPrefix() & "_" & NullToString(dr.Item("group_id"), "") & "_" & NullToString(dr.Item("time_code_id"), "")

            Case AMAGDataManager.GROUP_TYPE.USER_READER
                Group.external_id = GetExternalIDPrefix() & NullToString(dr.Item("reader_id"), "") & "__" & NullToString(dr.Item("time_code_id"), "")
        End Select
        Return Group

    End Function

    ''' <summary>
    ''' The prefixed DeviceID is the key that AMAGMapActivity and AMAGMapGroupReaders use to look
    ''' readers up.
    ''' </summary>
    Public Function AMAGMapReader(ByVal dr As DataRow) As ReaderData
        Dim Reader As New ReaderData
        'ID Field is new prefix and AMAG's reader external ID
        Reader.external_id = GetExternalIDPrefix() & dr.Item("external_id")

        'Map Fields
        Reader.name = dr.Item("name")

        Return Reader

    End Function

    ''' <summary>
    ''' The prefixed TimeCodeID is the key the interval and group-reader mappers use to find the
    ''' local time zone.
    ''' </summary>
    Public Function AMAGMapTimeZones(ByVal dr As DataRow) As TimezoneData
        Dim tz As New TimezoneData

        tz.external_id = GetExternalIDPrefix() & dr.Item("TimeCodeID")
        tz.name = dr.Item("TimeCodeName")
        Return tz

    End Function

    ''' <summary>
    ''' Row-only mapper signature, used by UpdateGenericTable when no local lookup is needed.
    ''' </summary>
    Public Delegate Function BaseDataDelegateMapData(ByVal dr As DataRow) As BaseData


    ''' <summary>
    ''' Returns Nothing when the time code has no local time zone yet, which is why time zones are
    ''' synced before intervals.
    ''' </summary>
    Public Function AMAGMapTimeZoneInterval(ByVal dr As DataRow, conn As DbConnection) As TimezoneIntervalData

        Dim ti As New TimezoneIntervalData

        ' The id is the prefix plus the time code, an underscore and the period; time code 3,
        ' period 2 gives prefix + 3_2.
        ti.external_id = GetExternalIDPrefix() & NullToString(dr.Item("TimeCodeId") & "_" & dr.Item("TimePeriodId"), "")

        Dim extTimeCodeId1 As String = GetExternalIDPrefix() & NullToInteger(dr.Item("TimeCodeId"), -1)
        Dim sSQL As String = "SELECT id FROM timezones WHERE deleted_at IS NULL AND external_id = '" & extTimeCodeId1 & "'"
        Dim dtTimeCode As DataTable = g_dbConn.GetDataTableBySQL(sSQL, conn, Nothing, "")

        If Not dtTimeCode Is Nothing AndAlso dtTimeCode.Rows.Count > 0 Then
            ti.timezone_id = dtTimeCode.Rows(0).Item("id")
        Else
            Return Nothing
        End If

        ' Start and end are the text of today's date plus the minute offsets written by
        ' GetAMAGTimeCodeIntervals, so Date.Parse recovers the time of day.
        ti.start_time = Date.Parse(dr.Item("start_time"))
        ti.end_time = Date.Parse(dr.Item("end_time"))

        ti.monday = NullToBoolean(dr.Item("monday"), False)
        ti.tuesday = NullToBoolean(dr.Item("tuesday"), False)
        ti.wednesday = NullToBoolean(dr.Item("wednesday"), False)
        ti.thursday = NullToBoolean(dr.Item("thursday"), False)
        ti.friday = NullToBoolean(dr.Item("friday"), False)
        ti.saturday = NullToBoolean(dr.Item("saturday"), False)
        ti.sunday = NullToBoolean(dr.Item("sunday"), False)

        Return ti

    End Function

    ''' <summary>
    ''' Links one reader to one group, resolving the local group, reader and time zone ids with one
    ''' query each on the shared connection. A lookup that does not return exactly one row leaves
    ''' that field unset.
    ''' </summary>
    Public Function AMAGMapGroupReaders(ByVal dr As DataRow, conn As DbConnection) As GroupReaderData
        Dim groupReader As New GroupReaderData

        ' external_data keeps the group kind, so the link records which of the three id formats it
        ' used.
        groupReader.external_data = NullToInteger(dr.Item("group_type_id"), -1)

        Dim extGroupID As String = ""
        Dim reader As DataTable
        Dim sSQL As String

        Select Case (groupReader.external_data)
            Case AMAGDataManager.GROUP_TYPE.ACCESS_GROUP
                extGroupID = NullToString(dr.Item("access_code_id"), "")

            Case AMAGDataManager.GROUP_TYPE.GROUP_READERS

                extGroupID = "_" & NullToString(dr.Item("group_id"), "") & "_" & NullToString(dr.Item("time_code_id"), "")

            Case AMAGDataManager.GROUP_TYPE.USER_READER
                extGroupID = NullToString(dr.Item("reader_id"), "") & "__" & NullToString(dr.Item("time_code_id"), "")
        End Select

        ' The link id is the prefix, the reader id, an ampersand and the group id without prefix;
        ' reader 9 in reader group 4 under time code 2 gives prefix + 9&_4_2.
        groupReader.external_id = GetExternalIDPrefix() & dr.Item("reader_id") & "&" & extGroupID

        extGroupID = GetExternalIDPrefix() & extGroupID
        sSQL = "SELECT id FROM groups WHERE external_id = '" & extGroupID & "' AND deleted_at IS NULL"
        reader = g_dbConn.GetDataTableBySQL(sSQL, conn, Nothing, "")

        If Not reader Is Nothing AndAlso reader.Rows.Count = 1 Then
            groupReader.group_id = NullToInteger(reader.Rows(0).Item("id"), -1)
        End If

        Dim extReaderId As String = GetExternalIDPrefix() & dr.Item("reader_id")
        sSQL = "SELECT id FROM readers WHERE external_id = '" & extReaderId & "' AND deleted_at IS NULL"
        reader = g_dbConn.GetDataTableBySQL(sSQL, conn, Nothing, "")

        If Not reader Is Nothing AndAlso reader.Rows.Count = 1 Then
            groupReader.reader_id = NullToInteger(reader.Rows(0).Item("id"), -1)
        End If

        Dim extTimeCodeId As String = GetExternalIDPrefix() & dr.Item("time_code_id")

        ' Only positive time codes are looked up; -1 marks a row with no time code.
        If Not dr.Item("time_code_id") Is Nothing AndAlso NullToInteger(dr.Item("time_code_id"), -1) > 0 Then
            sSQL = "SELECT id FROM timezones WHERE external_id = '" & extTimeCodeId & "'"
            Dim timecode As DataTable = g_dbConn.GetDataTableBySQL(sSQL, conn, Nothing, "")
            If Not timecode Is Nothing AndAlso timecode.Rows.Count = 1 Then
                groupReader.timezone_id = NullToInteger(timecode.Rows(0).Item("id"), -1)
            End If
        End If

        Return groupReader

    End Function

    ''' <summary>
    ''' Uses the same id scheme as AMAGMapGroupReaders, with the user's CardID in place of the
    ''' reader. Group and user come from the hashtables UpdateGroupsUsers preloads, and either stays
    ''' unset when it is not found.
    ''' </summary>
    Public Function AMAGMapGroupsUsers(ByVal dr As DataRow, ByVal htGroups As Hashtable, ByVal htUsers As Hashtable) As GroupUserData
        Dim groupUser As New GroupUserData

        groupUser.external_data = NullToInteger(dr.Item("group_type_id"), -1)

        Dim GroupExtID As String = ""

        Select Case (groupUser.external_data)
            Case AMAGDataManager.GROUP_TYPE.ACCESS_GROUP
                GroupExtID = NullToString(dr.Item("access_code_id"), "")

            Case AMAGDataManager.GROUP_TYPE.GROUP_READERS
                GroupExtID = "_" & NullToString(dr.Item("group_id"), "") & "_" & NullToString(dr.Item("time_code_id"), "")

            Case AMAGDataManager.GROUP_TYPE.USER_READER
                GroupExtID = NullToString(dr.Item("reader_id"), "") & "__" & NullToString(dr.Item("time_code_id"), "")
        End Select

        ' Example: user 12 with access code 6 gives prefix + 12&6.
        groupUser.external_id = GetExternalIDPrefix() & NullToString(dr.Item("user_id"), "") & "&" & GroupExtID

        GroupExtID = GetExternalIDPrefix() & GroupExtID

        If htGroups.ContainsKey(GroupExtID) Then groupUser.group_id = htGroups.Item(GroupExtID)

        Dim extUserID As String = GetExternalIDPrefix() & dr.Item("user_id")

        If htUsers.ContainsKey(extUserID) Then groupUser.user_id = htUsers.Item(extUserID)

        Return groupUser

    End Function

    ''' <summary>
    ''' Applies the sql where clause 
    ''' </summary>
    Private Sub GetWhere(ByRef sWhere As String)

        ' With no filter enabled, sWhere is left as is. Otherwise it appends " AND ch.CardID
        ' In(subquery)", keeping only cards that pass every enabled filter, so sWhere must already
        ' hold WHERE and a condition and the outer query must alias its table ch.
        If (m_bFilterLostBadges Or m_bFilterStoppedBadges Or m_bFilterForcedInactiveBadges Or m_bFilterInvalidDateExceeded Or m_bFilterExpirationDateExceeded) Then
            Dim sExtraWhere As String = " ch.CardID In(Select c.cardid FROM multimax.dbo.ViewCardInfoTable c WHERE "
            Dim sWhereParts As String = ""

            If m_bFilterLostBadges Then

                sWhereParts = " (c.Lost = 0) "

            End If

            If m_bFilterStoppedBadges Then

                If sWhereParts <> "" Then
                    sWhereParts = sWhereParts & " AND "
                End If

                sWhereParts = sWhereParts & "(c.StopBadge = 0) "

            End If

            If m_bFilterForcedInactiveBadges Then

                If sWhereParts <> "" Then
                    sWhereParts = sWhereParts & " AND "
                End If

                sWhereParts = sWhereParts & "(c.ForcedInactive = 0) "

            End If

            If m_bFilterInvalidDateExceeded Then

                If sWhereParts <> "" Then
                    sWhereParts = sWhereParts & " AND "
                End If

                sWhereParts = sWhereParts & " (c.InactiveDateTime >= '" & Format(Date.Now(), "yyyy-MM-dd HH:mm:ss.FFF") & "') "

            End If

            If m_bFilterExpirationDateExceeded Then

                If sWhereParts <> "" Then
                    sWhereParts = sWhereParts & " AND "
                End If

                sWhereParts = sWhereParts & " (c.ExpirationDateTime >= '" & Format(Date.Now(), "yyyy-MM-dd HH:mm:ss.FFF") & "') "

            End If

            ' Example: with the Lost and Stopped filters on, this appends AND ch.CardID In(Select
            ' c.cardid FROM the card view WHERE (c.Lost = 0) AND (c.StopBadge = 0)).
            sExtraWhere = sExtraWhere & sWhereParts & ")"

            sWhere = sWhere & " AND " & sExtraWhere

        End If

    End Sub

#Region "Import CardHolders"


    ''' <summary>
    ''' Writes generated cardholders into the source's import table with one parameterised insert
    ''' each, for i from iStart to iTotal - 1. Row i gets card i + 60000, PersonalData1 i + 30000,
    ''' IDSCode i + 100000 and the name User i Test, so i = 5 gives card 60005.
    ''' </summary>
    Public Function ImportCardHolders(ByRef iStart As Integer, iTotal As Integer, Optional ByRef sErr As String = "") As Boolean

        Dim bSuccess As Boolean = False
        Dim iErrorCount As Integer = 0

        ' Connects only when no wrapper exists yet.
        If m_dbAMAG Is Nothing Then
            bSuccess = ConnectToDb(sErr)
        End If

        For i As Integer = iStart To (iTotal - 1)

            Dim Card As Integer = i + 60000
            Dim PID As Integer = i + 30000
            Dim First As String = "User " & i
            Dim Last As String = "Test"
            Dim Company As Integer = 1
            Dim Pin As Integer = 4444
            Dim RecordRequest As Integer = 0
            Dim RecordStatus As Integer = 0
            Dim CustomerCode As Integer = 999999
            Dim Import As Integer = 1
            Dim AuthID As Integer = i + 100000
            Dim AccessCodeId As Integer = 2

            Dim sSQL As String

            sSQL = "INSERT INTO multiMaxImport.dbo.DataImportTable(LastName, FirstName, CardNumber, CompanyID, PIN, PersonalData1, RecordRequest, RecordStatus, CustomerCode, ImportNow, IDSCode, AccessCodeID) " &
                    "VALUES (@LastName, @FirstName, @CardNumber, @CompanyID, @PIN, @PersonalData1, @RecordRequest, @RecordStatus, @CustomerCode, @ImportNow, @IDSCode, @AccessCodeID) "


            Dim params As New List(Of DbParameter)
            params.Add(m_dbAMAG.NewDbParameter("LastName", DbType.String, Last))
            params.Add(m_dbAMAG.NewDbParameter("FirstName", DbType.String, First))
            params.Add(m_dbAMAG.NewDbParameter("CardNumber", DbType.Int32, Card))
            params.Add(m_dbAMAG.NewDbParameter("CompanyID", DbType.Int32, Company))
            params.Add(m_dbAMAG.NewDbParameter("PIN", DbType.String, Pin))
            params.Add(m_dbAMAG.NewDbParameter("PersonalData1", DbType.String, PID))
            params.Add(m_dbAMAG.NewDbParameter("RecordRequest", DbType.Int16, RecordRequest))
            params.Add(m_dbAMAG.NewDbParameter("RecordStatus", DbType.Int16, RecordStatus))
            params.Add(m_dbAMAG.NewDbParameter("CustomerCode", DbType.Int32, CustomerCode))
            params.Add(m_dbAMAG.NewDbParameter("ImportNow", DbType.Int16, Import))
            params.Add(m_dbAMAG.NewDbParameter("IDSCode", DbType.String, AuthID))
            params.Add(m_dbAMAG.NewDbParameter("AccessCodeID", DbType.Int32, AccessCodeId))

            Dim resSQL As Integer = m_dbAMAG.ExecuteNonQuery(sSQL, params, sErr)

            If resSQL <= 0 Then
                RaiseLoggedEvent("Failed to insert record: " & sErr & vbCrLf &
                                "User- " & First & " " & Last, Logging.LOG_TYPE.ERROR)
                iErrorCount = iErrorCount + 1
                ' After six failed inserts the loop stops; earlier failures are only logged.
                If iErrorCount > 5 Then
                    RaiseLoggedEvent("Excessive failures- Exiting import loop", Logging.LOG_TYPE.ERROR)
                    Exit For
                End If
            End If

        Next

        Return bSuccess

    End Function

    Public Function getBadgeTypes()

    End Function

#End Region

    Private Enum AlarmTransactionType As Integer
        EventType = 0
        AlarmType = 1
    End Enum

    ''' <summary>
    ''' Mapper signature for rows that need local lookups. UpdateGenericTable passes the connection
    ''' it opened for the rows.
    ''' </summary>
    Public Delegate Function BaseDataLookupTableDelegateMapData(ByVal dr As DataRow, ByVal conn As DbConnection) As BaseData

    Public Delegate Sub DelegateRecordDeleted(ByVal lst As List(Of BaseData))

    Public Delegate Sub DelegateRecordsUpdated(ByVal lst As List(Of BaseData))

    ''' <summary>
    ''' Stored in group_type_id and in the external_data of group links; each value selects one of
    ''' the three external id formats.
    ''' </summary>
    Public Enum GROUP_TYPE As Integer
        USER_READER = 0
        GROUP_READERS = 1
        ACCESS_GROUP = 2
    End Enum

    Public Delegate Function GetDataDelegate() As DataTable

    ''' <summary>
    ''' Values of the source ResponseMnemonic column that this class reads and writes; only
    ''' DoorEntry counts for occupancy.
    ''' </summary>
    Private Enum ResponseMnemonic As Integer
        DoorDenied = 16708
        DoorEntry = 17238
        DoorForced = 17510
        UnknownCard = 21845
    End Enum

    ''' <summary>
    ''' Only HSE changes behaviour in this class.
    ''' </summary>
    Public Enum SOFTWARE_EDITION As Integer
        Professional81 = 0
        Enterprise81 = 1
        Enterprise = 2
        HSE = 3
        Professional9 = 4
    End Enum

End Class
