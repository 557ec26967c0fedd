' Exposes handheld setup, certificate-store, UI, Let's Encrypt and API options as properties on
' the shared settings class, each backed by a field of m_SettingsVariables. Every setter first
' writes the new value into that in-memory field and then passes a fixed snake_case key plus the
' field's value to SaveSettingToDB. Getters only return the in-memory field and never read
' storage, so the fields must already be filled before any getter is relied on. The three Size
' properties are persisted as "width,height" text through SizeToString, and StringToSize parses
' such text back into a Size, falling back to a default.
Option Strict Off
Option Explicit On

Imports Ralvaria.RFID
Imports Ralvaria.Utilities
Imports XPressEntry

Partial Public Class cProgramSettings

#Region "General Settings"
    ''' <summary>
    ''' Should we automatically create doors when setting up handhelds?
    ''' </summary>
    Public Property HandheldSetupAutoCreateDoors As Boolean
        Set(value As Boolean)
            ' The in-memory field is assigned before the save call, so if SaveSettingToDB throws,
            ' readers of this property still see the new value even though it was not stored.
            m_SettingsVariables.HandheldSetupAutoCreateDoors = value
            ' The saved value is read back from the field just assigned, so it is always identical
            ' to value; the key string is the only link between this property and its stored row.
            SaveSettingToDB("handheld_setup_auto_create_doors", m_SettingsVariables.HandheldSetupAutoCreateDoors)
        End Set
        Get
            Return m_SettingsVariables.HandheldSetupAutoCreateDoors
        End Get
    End Property

    ''' <summary>
    ''' When to expire new unapproved handhelds
    ''' </summary>
    Public Property HandheldSetupRegistrationExpires As DateTime
        Set(value As DateTime)
            ' No check is made that the expiry lies in the future; any DateTime, including
            ' DateTime.MinValue, is kept and saved unchanged.
            m_SettingsVariables.HandheldSetupRegistrationExpires = value
            ' The DateTime itself, not a formatted string, is handed to SaveSettingToDB, so how it
            ' becomes text is decided there.
            SaveSettingToDB("handheld_setup_registration_expires", m_SettingsVariables.HandheldSetupRegistrationExpires)
        End Set
        Get
            Return m_SettingsVariables.HandheldSetupRegistrationExpires
        End Get
    End Property

    ''' <summary>
    ''' Any Integer is accepted, including zero and negatives; nothing here checks that a reader
    ''' profile with this ID exists.
    ''' </summary>
    Public Property HandheldSetupReaderProfileID As Integer
        Set(value As Integer)
            ' The field is updated before persisting, following the same order as every other
            ' setter in this class.
            m_SettingsVariables.HandheldSetupReaderProfileID = value
            SaveSettingToDB("handheld_setup_reader_profile_id", m_SettingsVariables.HandheldSetupReaderProfileID)
        End Set
        Get
            Return m_SettingsVariables.HandheldSetupReaderProfileID
        End Get
    End Property

    ''' <summary>
    '''The server name
    ''' </summary>
    Public Property ServerHostName As String
        Set(value As String)
            ' Nothing or an empty string is stored and saved as given; there is no trimming or
            ' host-name validation.
            m_SettingsVariables.ServerHostName = value
            SaveSettingToDB("server_hostname", m_SettingsVariables.ServerHostName)
        End Set
        Get
            Return m_SettingsVariables.ServerHostName
        End Get
    End Property

    ''' <summary>
    ''' Disable the less secure 5 digit registration
    ''' </summary>
    Public Property DisableLessSecureRegistration As Boolean
        Set(value As Boolean)
            ' Same write-then-save pattern; a getter call made before the save finishes already
            ' sees the new flag.
            m_SettingsVariables.DisableLessSecureRegistration = value
            SaveSettingToDB("disable_less_secure_registration", m_SettingsVariables.DisableLessSecureRegistration)
        End Set
        Get
            Return m_SettingsVariables.DisableLessSecureRegistration
        End Get
    End Property

#End Region


#Region "Certificate Store Settings"
    ''' <summary>
    ''' The certstore in windows
    ''' </summary>
    Public Property ServiceCertStoreName As Integer
        Set(value As Integer)
            ' Held as a plain Integer, so any value is accepted and saved with no range check
            ' against valid store names.
            m_SettingsVariables.ServiceCertStoreName = value
            SaveSettingToDB("service_cert_store_name", m_SettingsVariables.ServiceCertStoreName)
        End Set
        Get
            Return m_SettingsVariables.ServiceCertStoreName
        End Get
    End Property

    ''' <summary>
    ''' The local machine that the certificate is located on
    ''' </summary>
    Public Property ServiceCertStoreLocation As Integer
        Set(value As Integer)
            ' Also a plain Integer with no range check; callers converting it to a store location
            ' must deal with out-of-range values themselves.
            m_SettingsVariables.ServiceCertStoreLocation = value
            SaveSettingToDB("service_cert_store_location", m_SettingsVariables.ServiceCertStoreLocation)
        End Set
        Get
            Return m_SettingsVariables.ServiceCertStoreLocation
        End Get
    End Property

    ''' <summary>
    ''' the standard to use to search for the certified named
    ''' </summary>
    Public Property ServiceCertX509FindType As Integer
        Set(value As Integer)
            ' Stored as a bare Integer; the find value below is only meaningful together with this
            ' type, so the two should be changed as a pair.
            m_SettingsVariables.ServiceCertX509FindType = value
            SaveSettingToDB("service_cert_x509_find_type", m_SettingsVariables.ServiceCertX509FindType)
        End Set
        Get
            Return m_SettingsVariables.ServiceCertX509FindType
        End Get
    End Property
    ''' <summary>
    ''' The value for the find type
    ''' </summary>
    Public Property ServiceCertFindValue As String
        Set(value As String)
            ' The find value is saved verbatim, including Nothing or empty, and nothing here
            ' checks that it matches any certificate.
            m_SettingsVariables.ServiceCertFindValue = value
            SaveSettingToDB("service_cert_find_value", m_SettingsVariables.ServiceCertFindValue)
        End Set
        Get
            Return m_SettingsVariables.ServiceCertFindValue
        End Get
    End Property
#End Region

#Region "UI Settings"
    ''' <summary>
    ''' Should we show reader timezones screen?
    ''' </summary>
    Public Property ShowReaderTimezones As Boolean
        Set(value As Boolean)
            ' Each UI flag in this region follows the same pattern: the field is set, then the
            ' flag is saved under its own key.
            m_SettingsVariables.ShowReaderTimezones = value
            SaveSettingToDB("show_reader_timezones", m_SettingsVariables.ShowReaderTimezones)
        End Set
        Get
            Return m_SettingsVariables.ShowReaderTimezones
        End Get
    End Property

    ''' <summary>
    ''' Should we show reader merging screen?
    ''' </summary>
    Public Property ShowReaderMerging As Boolean
        Set(value As Boolean)
            m_SettingsVariables.ShowReaderMerging = value
            SaveSettingToDB("show_reader_merging", m_SettingsVariables.ShowReaderMerging)
        End Set
        Get
            Return m_SettingsVariables.ShowReaderMerging
        End Get
    End Property

    ''' <summary>
    ''' Should we show the idscan options?
    ''' </summary>
    Public Property ShowIDScanOptions As Boolean
        Set(value As Boolean)
            m_SettingsVariables.ShowIDScanOptions = value
            SaveSettingToDB("show_idscan_options", m_SettingsVariables.ShowIDScanOptions)
        End Set
        Get
            Return m_SettingsVariables.ShowIDScanOptions
        End Get
    End Property

    ''' <summary>
    ''' The format string is not checked here, so an invalid pattern is stored and saved and only
    ''' fails where it is later used to format a timestamp.
    ''' </summary>
    Public Property TimestampDisplayFormat As String
        Set(value As String)
            ' Nothing and empty strings pass straight through to the field and to SaveSettingToDB.
            m_SettingsVariables.TimestampDisplayFormat = value
            SaveSettingToDB("timestamp_display_format", m_SettingsVariables.TimestampDisplayFormat)
        End Set
        Get
            Return m_SettingsVariables.TimestampDisplayFormat
        End Get
    End Property

    ''' <summary>
    ''' Should we show RFID?
    ''' </summary>
    Public Property ShowRFID As Boolean
        Set(value As Boolean)
            m_SettingsVariables.ShowRFID = value
            SaveSettingToDB("show_rfid", m_SettingsVariables.ShowRFID)
        End Set
        Get
            Return m_SettingsVariables.ShowRFID
        End Get
    End Property

    ''' <summary>
    ''' Should we show Timezones?
    ''' </summary>
    Public Property ShowTimezones As Boolean
        Set(value As Boolean)
            m_SettingsVariables.ShowTimezones = value
            SaveSettingToDB("show_timezones", m_SettingsVariables.ShowTimezones)
        End Set
        Get
            Return m_SettingsVariables.ShowTimezones
        End Get
    End Property
    ''' <summary>
    ''' Holidays?
    ''' </summary>
    Public Property ShowHolidays As Boolean
        Set(value As Boolean)
            m_SettingsVariables.ShowHolidays = value
            SaveSettingToDB("show_holidays", m_SettingsVariables.ShowHolidays)
        End Set
        Get
            Return m_SettingsVariables.ShowHolidays
        End Get
    End Property

    Public Property ShowPreRegistration As Boolean
        Set(value As Boolean)
            m_SettingsVariables.ShowPreRegistration = value
            SaveSettingToDB("show_pre_registration", m_SettingsVariables.ShowPreRegistration)
        End Set
        Get
            Return m_SettingsVariables.ShowPreRegistration
        End Get
    End Property
    ''' <summary>
    ''' Badge layouts?
    ''' </summary>
    Public Property ShowBadgeLayouts As Boolean
        Set(value As Boolean)
            m_SettingsVariables.ShowBadgeLayouts = value
            SaveSettingToDB("show_badge_layouts", m_SettingsVariables.ShowBadgeLayouts)
        End Set
        Get
            Return m_SettingsVariables.ShowBadgeLayouts
        End Get
    End Property

    ''' <summary>
    ''' Muster sites?
    ''' </summary>
    Public Property ShowMusterSites As Boolean
        Set(value As Boolean)
            m_SettingsVariables.ShowMusterSites = value
            SaveSettingToDB("show_muster_sites", m_SettingsVariables.ShowMusterSites)
        End Set
        Get
            Return m_SettingsVariables.ShowMusterSites
        End Get
    End Property

    ''' <summary>
    '''Maps?
    ''' </summary>
    Public Property ShowMaps As Boolean
        Set(value As Boolean)
            m_SettingsVariables.ShowMaps = value
            SaveSettingToDB("show_maps", m_SettingsVariables.ShowMaps)
        End Set
        Get
            Return m_SettingsVariables.ShowMaps
        End Get
    End Property

    ''' <summary>
    ''' Only show users to non admin roles
    ''' </summary>
    Public Property OnlyShowUsersToNonAdmin As Boolean
        Set(value As Boolean)
            ' The key mirrors the property name; search by the key string when tracing where this
            ' value is stored.
            m_SettingsVariables.OnlyShowUsersToNonAdmin = value
            SaveSettingToDB("only_show_users_to_non_admin", m_SettingsVariables.OnlyShowUsersToNonAdmin)
        End Set
        Get
            Return m_SettingsVariables.OnlyShowUsersToNonAdmin
        End Get
    End Property

    Public Property ShowAndSortByLastReaderScan As Boolean
        Set(value As Boolean)
            m_SettingsVariables.ShowAndSortByLastReaderScan = value
            ' The key "show_last_reader" differs from the property name
            ' ShowAndSortByLastReaderScan, so a search by property name will not find the stored
            ' key.
            SaveSettingToDB("show_last_reader", m_SettingsVariables.ShowAndSortByLastReaderScan)
        End Set
        Get
            Return m_SettingsVariables.ShowAndSortByLastReaderScan
        End Get
    End Property

    ''' <summary>
    ''' Allow muster start
    ''' </summary>
    Public Property AllowStartMuster As Boolean
        Set(value As Boolean)
            m_SettingsVariables.AllowStartMuster = value
            SaveSettingToDB("allow_start_muster", m_SettingsVariables.AllowStartMuster)
        End Set
        Get
            Return m_SettingsVariables.AllowStartMuster
        End Get
    End Property

    ''' <summary>
    ''' Muster in muster zones on start
    ''' </summary>
    Public Property MusterUsersInMusterZonesOnStart As Boolean
        Set(value As Boolean)
            m_SettingsVariables.MusterUsersInMusterZonesOnStart = value
            SaveSettingToDB("muster_users_in_muster_zones_on_start", m_SettingsVariables.MusterUsersInMusterZonesOnStart)
        End Set
        Get
            Return m_SettingsVariables.MusterUsersInMusterZonesOnStart
        End Get
    End Property

    ''' <summary>
    '''  Sizes for buttons, dropdown items etc
    ''' </summary>
    Public Property TileImageSize As Drawing.Size
        Set(value As Drawing.Size)
            ' A Size is a structure, so the field receives its own copy of Width and Height.
            m_SettingsVariables.TileImageSize = value
            ' Sizes are not passed as-is but flattened by SizeToString; for example Size(64,48) is
            ' saved as the text "64,48", which StringToSize can read back.
            SaveSettingToDB("tile_image_size", SizeToString(m_SettingsVariables.TileImageSize))
        End Set
        Get

            ' Returns the cached Size; the "width,height" text is not re-parsed on each read.
            Return m_SettingsVariables.TileImageSize
        End Get
    End Property

    Public Property MusterTileSize As Drawing.Size
        Set(value As Drawing.Size)
            m_SettingsVariables.MusterTileSize = value
            ' Uses the same "width,height" text encoding as the tile image size, so StringToSize
            ' can read it back with a suitable default.
            SaveSettingToDB("muster_tile_size", SizeToString(m_SettingsVariables.MusterTileSize))
        End Set
        Get
            Return m_SettingsVariables.MusterTileSize
        End Get
    End Property
    Public Property OccupancyTileSize As Drawing.Size
        Set(value As Drawing.Size)
            m_SettingsVariables.OccupancyTileSize = value
            ' Same encoding again; a zero Size is saved as "0,0" and parses back to Size(0,0), not
            ' to the default.
            SaveSettingToDB("occupancy_tile_size", SizeToString(m_SettingsVariables.OccupancyTileSize))
        End Set
        Get
            Return m_SettingsVariables.OccupancyTileSize
        End Get
    End Property


#End Region

#Region "Let's Encrypt"

    ''' <summary>
    ''' The autoexit check in time in seconds
    ''' </summary>
    Public Property AutoExitCheckInSeconds As Integer
        Set(value As Integer)
            ' Although listed under this region, this is an auto-exit interval in seconds; no
            ' lower bound is enforced, so zero or negative values are saved as given.
            m_SettingsVariables.AutoExitCheckInSeconds = value
            SaveSettingToDB("autoexit_check_in_seconds", m_SettingsVariables.AutoExitCheckInSeconds)
        End Set
        Get
            Return m_SettingsVariables.AutoExitCheckInSeconds
        End Get
    End Property

    ''' <summary>
    ''' The lets encrypt key
    ''' </summary>
    Public Property LetsEncryptKey As String
        Set(value As String)
            ' Key, token, email and account key strings in this region are saved exactly as given,
            ' with no trimming, validation or encoding here.
            m_SettingsVariables.LetsEncryptKey = value
            SaveSettingToDB("letsencrypt_key", m_SettingsVariables.LetsEncryptKey)
        End Set
        Get
            Return m_SettingsVariables.LetsEncryptKey
        End Get
    End Property

    ''' <summary>
    ''' The lets encrypt token
    ''' </summary>
    Public Property LetsEncryptToken As String
        Set(value As String)
            m_SettingsVariables.LetsEncryptToken = value
            SaveSettingToDB("letsencrypt_token", m_SettingsVariables.LetsEncryptToken)
        End Set
        Get
            Return m_SettingsVariables.LetsEncryptToken
        End Get
    End Property

    ''' <summary>
    ''' Domains (comma)
    ''' </summary>
    Public Property LetsEncryptDomains As String
        Set(value As String)
            ' The domain list is kept as one comma-joined string; splitting it into separate
            ' domains is left to whoever reads it.
            m_SettingsVariables.LetsEncryptDomains = value
            SaveSettingToDB("letsencrypt_domains", m_SettingsVariables.LetsEncryptDomains)
        End Set
        Get
            Return m_SettingsVariables.LetsEncryptDomains
        End Get
    End Property

    ''' <summary>
    ''' Email
    ''' </summary>
    Public Property LetsEncryptEmail As String
        Set(value As String)
            m_SettingsVariables.LetsEncryptEmail = value
            SaveSettingToDB("letsencrypt_email", m_SettingsVariables.LetsEncryptEmail)
        End Set
        Get
            Return m_SettingsVariables.LetsEncryptEmail
        End Get
    End Property

    ''' <summary>
    ''' The account key
    ''' </summary>
    Public Property LetsEncryptAccountKey As String
        Set(value As String)
            m_SettingsVariables.LetsEncryptAccountKey = value
            SaveSettingToDB("letsencrypt_account_key", m_SettingsVariables.LetsEncryptAccountKey)
        End Set
        Get
            Return m_SettingsVariables.LetsEncryptAccountKey
        End Get
    End Property

    ''' <summary>
    ''' Any Integer is accepted; no unit or minimum is enforced by this setter.
    ''' </summary>
    Public Property LetsEncryptCertRenewalPeriod As Integer
        Set(value As Integer)
            m_SettingsVariables.LetsEncryptCertRenewalPeriod = value
            SaveSettingToDB("letsencrypt_cert_renewal_period", m_SettingsVariables.LetsEncryptCertRenewalPeriod)
        End Set
        Get
            Return m_SettingsVariables.LetsEncryptCertRenewalPeriod
        End Get
    End Property

#End Region

#Region "API Settings"

    ''' <summary>
    ''' API v2 Http Port Number
    ''' </summary>
    Public Property ApiV2HttpPort As Integer
        Set(value As Integer)
            ' Port numbers are not range-checked here, so values outside 1 to 65535, or the same
            ' port as the HTTPS setting, are saved without error.
            m_SettingsVariables.ApiV2HttpPort = value
            SaveSettingToDB("api_v2_http_port", m_SettingsVariables.ApiV2HttpPort)
        End Set
        Get
            Return m_SettingsVariables.ApiV2HttpPort
        End Get
    End Property

    ''' <summary>
    ''' API v2 Https Port Number
    ''' </summary>
    Public Property ApiV2HttpsPort As Integer
        Set(value As Integer)
            ' Nothing compares this port against the HTTP port above, so both can be set to the
            ' same number.
            m_SettingsVariables.ApiV2HttpsPort = value
            SaveSettingToDB("api_v2_https_port", m_SettingsVariables.ApiV2HttpsPort)
        End Set
        Get
            Return m_SettingsVariables.ApiV2HttpsPort
        End Get
    End Property

    ''' <summary>
    ''' Maximum activity size
    ''' </summary>
    Public Property MaxActivitySize As Integer
        Set(value As Integer)
            ' Any Integer is accepted and saved, including zero or negative values.
            m_SettingsVariables.MaxActivitySize = value
            SaveSettingToDB("max_activity_size", m_SettingsVariables.MaxActivitySize)
        End Set
        Get
            Return m_SettingsVariables.MaxActivitySize
        End Get
    End Property

    ''' <summary>
    ''' Include the GUID in the datamanager logs
    ''' </summary>
    Public Property IncludeGUIDINDataManagerLog As Boolean
        Set(value As Boolean)
            m_SettingsVariables.IncludeGUIDINDataManagerLog = value
            SaveSettingToDB("include_guid_in_dm_log", m_SettingsVariables.IncludeGUIDINDataManagerLog)
        End Set
        Get
            Return m_SettingsVariables.IncludeGUIDINDataManagerLog
        End Get
    End Property

    ''' <summary>
    ''' Despite the name, this is a Boolean flag, saved under "aes256_zip_file_password".
    ''' </summary>
    Public Property AES256ZipPassword As Boolean
        Set(value As Boolean)
            m_SettingsVariables.AES256ZipPassword = value
            SaveSettingToDB("aes256_zip_file_password", m_SettingsVariables.AES256ZipPassword)
        End Set
        Get
            Return m_SettingsVariables.AES256ZipPassword
        End Get
    End Property

    ''' <summary>
    ''' Force endpoints v2 to cache on client side
    ''' </summary>
    Public Property HTTPCacheAgeLimit As Integer
        Set(value As Integer)
            ' The age limit is a plain Integer with no unit conversion or bounds here; zero and
            ' negatives pass through unchanged.
            m_SettingsVariables.HTTPCacheAgeLimit = value
            SaveSettingToDB("http_cache_age_limit", m_SettingsVariables.HTTPCacheAgeLimit)
        End Set
        Get
            Return m_SettingsVariables.HTTPCacheAgeLimit
        End Get
    End Property

    ''' <summary>
    ''' Process badge activity
    ''' </summary>
    Public Property ProcessBadgeActivityPairing As Boolean
        Set(value As Boolean)
            m_SettingsVariables.ProcessBadgeActivityPairing = value
            SaveSettingToDB("process_badge_activity_pairing", m_SettingsVariables.ProcessBadgeActivityPairing)
        End Set
        Get
            Return m_SettingsVariables.ProcessBadgeActivityPairing
        End Get
    End Property

    ''' <summary>
    ''' SHA256 Credentials only
    ''' </summary>
    Public Property RequireSHA256Credentials As Boolean
        Set(value As Boolean)
            m_SettingsVariables.RequireSHA256Credentials = value
            SaveSettingToDB("require_sha256_credentials", m_SettingsVariables.RequireSHA256Credentials)
        End Set
        Get
            Return m_SettingsVariables.RequireSHA256Credentials
        End Get
    End Property

    ''' <summary>
    ''' Same write-then-save pattern; the flag is stored as given and not checked against other
    ''' settings.
    ''' </summary>
    Public Property ValidateData As Boolean
        Set(value As Boolean)
            m_SettingsVariables.ValidateData = value
            SaveSettingToDB("validate_data", m_SettingsVariables.ValidateData)
        End Set
        Get
            Return m_SettingsVariables.ValidateData
        End Get
    End Property

    ''' <summary>
    ''' If set to true, then do not immediately update reader on first device online/offline status, instead set the 
    ''' online or offline status to stale after an hour, then another hour, and make it inactive after one day.
    ''' </summary>
    Public Property QueueReaderUpdatesForHandheldStatus As Boolean
        Set(value As Boolean)
            ' This setter only records the flag; the delayed status handling described above is
            ' carried out elsewhere, by code that reads this value.
            m_SettingsVariables.QueueReaderUpdatesForHandheldStatus = value
            SaveSettingToDB("queue_reader_updates_for_handheld_status", m_SettingsVariables.QueueReaderUpdatesForHandheldStatus)
        End Set
        Get
            Return m_SettingsVariables.QueueReaderUpdatesForHandheldStatus
        End Get
    End Property

#End Region
    ''' <summary>
    ''' This property and the ones after it sit outside any region and are backed by fields whose
    ''' names differ from the property names, for example BShowDoorExternalData2.
    ''' </summary>
    Public Property ShowDoorExternalData2 As Boolean
        Set(value As Boolean)
            m_SettingsVariables.BShowDoorExternalData2 = value
            SaveSettingToDB("show_door_external_data_2", m_SettingsVariables.BShowDoorExternalData2)
        End Set
        Get
            Return m_SettingsVariables.BShowDoorExternalData2
        End Get
    End Property

    Public Property ProcessAlphaNumericalBadge As Boolean
        Set(value As Boolean)
            m_SettingsVariables.ProcessAlphaNumericalBadge = value
            SaveSettingToDB("process_alpha_numerical_badge", m_SettingsVariables.ProcessAlphaNumericalBadge)
        End Set
        Get
            Return m_SettingsVariables.ProcessAlphaNumericalBadge
        End Get
    End Property

    Public Property DisableUserOccupancyUpdates As Boolean
        Set(value As Boolean)
            ' The key "disable_user_occupancy" and the field BDisableUserOccupancy both leave out
            ' "Updates" from the property name.
            m_SettingsVariables.BDisableUserOccupancy = value
            SaveSettingToDB("disable_user_occupancy", m_SettingsVariables.BDisableUserOccupancy)
        End Set
        Get
            Return m_SettingsVariables.BDisableUserOccupancy
        End Get
    End Property

    Public Property EnableUserAccessCountResetTime As Boolean
        Set(value As Boolean)
            ' The enable flag and the reset time below are saved under separate keys and set
            ' independently; setting one does not change the other.
            m_SettingsVariables.BEnableUserAccessCountReset = value
            SaveSettingToDB("enable_user_access_count_reset", m_SettingsVariables.BEnableUserAccessCountReset)
        End Set
        Get
            Return m_SettingsVariables.BEnableUserAccessCountReset
        End Get
    End Property
    Public Property UserAccessCountResetTime As Integer
        Set(value As Integer)
            ' The field is IUserAccessCountResetTimer while the key is
            ' "user_access_count_reset_time"; any Integer is accepted with no bounds.
            m_SettingsVariables.IUserAccessCountResetTimer = value
            SaveSettingToDB("user_access_count_reset_time", m_SettingsVariables.IUserAccessCountResetTimer)
        End Set
        Get
            Return m_SettingsVariables.IUserAccessCountResetTimer
        End Get
    End Property

    ''' <summary>
    ''' Show Freedom Reader Form
    ''' </summary>
    Public Property ShowFreedomReaderForm As Boolean
        Set(value As Boolean)
            ' Same pattern, with the B-prefixed backing field BShowFreedomReaderForm.
            m_SettingsVariables.BShowFreedomReaderForm = value
            SaveSettingToDB("show_freedom_reader_form", m_SettingsVariables.BShowFreedomReaderForm)
        End Set
        Get
            Return m_SettingsVariables.BShowFreedomReaderForm
        End Get
    End Property

    Public Property EnableVehicles As Boolean
        Set(value As Boolean)
            ' The key "enable_vehicles" maps onto the B-prefixed field BEnableVehicles.
            m_SettingsVariables.BEnableVehicles = value
            SaveSettingToDB("enable_vehicles", m_SettingsVariables.BEnableVehicles)
        End Set
        Get
            Return m_SettingsVariables.BEnableVehicles
        End Get
    End Property


    Public Property HideEventsCompaniesFilter As Boolean
        Set(value As Boolean)
            ' The three event-filter flags are independent; each is saved under its own key and
            ' none affects the others here.
            m_SettingsVariables.BHideEventsCompaniesFilter = value
            SaveSettingToDB("hide_events_companies_filter", m_SettingsVariables.BHideEventsCompaniesFilter)
        End Set
        Get
            Return m_SettingsVariables.BHideEventsCompaniesFilter
        End Get
    End Property

    Public Property HideEventsGroupsFilter As Boolean
        Set(value As Boolean)
            m_SettingsVariables.BHideEventsGroupsFilter = value
            SaveSettingToDB("hide_events_groups_filter", m_SettingsVariables.BHideEventsGroupsFilter)
        End Set
        Get
            Return m_SettingsVariables.BHideEventsGroupsFilter
        End Get
    End Property

    Public Property HideEventsUsersFilter As Boolean
        Set(value As Boolean)
            m_SettingsVariables.BHideEventsUsersFilter = value
            SaveSettingToDB("hide_events_users_filter", m_SettingsVariables.BHideEventsUsersFilter)
        End Set
        Get
            Return m_SettingsVariables.BHideEventsUsersFilter
        End Get
    End Property
#Region "Private Structure Settings"
    ''' <summary>
    ''' Reverses SizeToString and never throws: any input it cannot turn into two integers yields
    ''' szDefault, so callers always get a usable Size.
    ''' </summary>
    Private Function StringToSize(strSize As String, szDefault As Size) As Size
        Dim sz As Size
        ' Nothing and "" skip parsing entirely and return the default.
        If String.IsNullOrEmpty(strSize) Then
            sz = szDefault
        Else
            ' The default is set before parsing so that input with fewer than two parts, such as
            ' "64", still returns szDefault even though no exception is raised.
            sz = szDefault
            Try
                ' A trailing extra part is ignored: "64,48,9" splits into three items and only the
                ' first two are used, giving Size(64,48).
                Dim rgstr As String() = strSize.Split(","c)
                ' Checking the length first keeps a single-part string from reaching the indexer,
                ' which would raise IndexOutOfRangeException.
                If rgstr.Length >= 2 Then
                    ' CInt converts each part and rounds fractional text, so "64.6,48" gives a
                    ' width of 65; non-numeric text such as "a,48" throws and is caught below.
                    sz = New Size(CInt(rgstr(0)), CInt(rgstr(1)))
                End If
            Catch ex As Exception
                ' Neither CInt call assigns sz before it succeeds, so sz still holds the default
                ' here; setting it again keeps the fallback explicit.
                sz = szDefault
            End Try
        End If
        ' Result is either the parsed pair or szDefault, never a partly parsed value.
        Return sz
    End Function
    ''' <summary>
    ''' Produces the text that the Size setters save, for example Size(120,80) becomes "120,80";
    ''' negative sizes give "-5,10", which StringToSize still parses.
    ''' </summary>
    Private Function SizeToString(sz As Size) As String
        ' The comma is the only separator, and integer-to-text conversion adds no grouping
        ' characters, so the output always splits back into exactly two parts.
        Return CStr(sz.Width) & "," & CStr(sz.Height)
    End Function
#End Region

End Class
