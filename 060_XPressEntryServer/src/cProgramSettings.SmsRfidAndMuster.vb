' Keeps a set of configuration values as read/write properties backed by fields of the shared
' m_SettingsVariables object: SMS and muster notification text, alert types, RFID evaluation
' tuning, grid display flags, badge, password, email batching, report path, thumbnail and handheld
' setup. Every getter returns the in-memory field and never touches the database. Every setter
' first assigns the new value to that field and then calls SaveSettingToDB with a fixed snake_case
' key and the field's value, so the cached copy is updated before the stored one. No setter
' validates, trims, converts or compares the incoming value.
Partial Public Class cProgramSettings


	Public Property EnableMusterOnSMS() As Boolean
		Get
			' Reads come only from m_SettingsVariables, so this reflects whatever that object
			' currently holds, not a fresh database read.
			Return Me.m_SettingsVariables.BNotificationEnableMuster
		End Get
		Set(ByVal Value As Boolean)
			' The field is assigned before the save call, so if SaveSettingToDB raises an error
			' the flag has already changed in memory and later reads return the new value.
			Me.m_SettingsVariables.BNotificationEnableMuster = Value
			' The value sent is read back from the field, not from Value; the two match because
			' nothing runs between the assignment and this call.
			Me.SaveSettingToDB("notification_enable_muster", Me.m_SettingsVariables.BNotificationEnableMuster)
		End Set
	End Property

	Public Property TwilioAccountID() As String
		Get
			Return Me.m_SettingsVariables.STwilioAccountId
		End Get
		Set(ByVal Value As String)
			' Any string, including Nothing or an empty string, is assigned and handed to
			' SaveSettingToDB unchanged; no format check is made on the account id.
			Me.m_SettingsVariables.STwilioAccountId = Value
			Me.SaveSettingToDB("twilio_account_id", Me.m_SettingsVariables.STwilioAccountId)
		End Set
	End Property

	Public Property TwilioAuthentication() As String
		Get
			Return Me.m_SettingsVariables.STwilioAuthentication
		End Get
		Set(ByVal Value As String)
			' No encoding or masking happens in this property; the text is cached and passed to
			' SaveSettingToDB exactly as received.
			Me.m_SettingsVariables.STwilioAuthentication = Value
			Me.SaveSettingToDB("twilio_auth", Me.m_SettingsVariables.STwilioAuthentication)
		End Set
	End Property

	Public Property TwilioPhoneNumber() As String
		Get
			Return Me.m_SettingsVariables.STwilioPhoneNumber
		End Get
		Set(ByVal Value As String)
			' The number is kept as free text, so no normalisation or digit check is applied
			' before it is cached and saved.
			Me.m_SettingsVariables.STwilioPhoneNumber = Value
			Me.SaveSettingToDB("twilio_phone_number", Me.m_SettingsVariables.STwilioPhoneNumber)
		End Set
	End Property

	' The address of the SMS service (the Twilio REST API), e.g. a stand-in on this machine.
	Public Property TwilioUrl() As String
		Get
			Return Me.m_SettingsVariables.STwilioUrl
		End Get
		Set(ByVal Value As String)
			' Assigning the URL only changes the cached and stored value; nothing here opens,
			' tests or reconnects to the address.
			Me.m_SettingsVariables.STwilioUrl = Value
			Me.SaveSettingToDB("twilio_url", Me.m_SettingsVariables.STwilioUrl)
		End Set
	End Property

	Public Property TwilioDownloadScheduleTime() As String
		Get
			Return Me.m_SettingsVariables.STwilioDownloadScheduleTime
		End Get
		Set(ByVal Value As String)
			' The schedule time is a String, so no time parsing happens here and any text is
			' accepted and saved as given.
			Me.m_SettingsVariables.STwilioDownloadScheduleTime = Value
			Me.SaveSettingToDB("twilio_download_schedule_time", Me.m_SettingsVariables.STwilioDownloadScheduleTime)
		End Set
	End Property

	Public Property TwilioEnableSMSDownload() As Boolean
		Get
			Return Me.m_SettingsVariables.BTwilioEnableSMSDownload
		End Get
		Set(ByVal Value As Boolean)
			' There is no check for an unchanged value, so assigning the same Boolean again still
			' triggers another SaveSettingToDB call.
			Me.m_SettingsVariables.BTwilioEnableSMSDownload = Value
			Me.SaveSettingToDB("twilio_enable_sms_download", Me.m_SettingsVariables.BTwilioEnableSMSDownload)
		End Set
	End Property

	Public Property NotifyMusterBody() As String
		Get
			Return Me.m_SettingsVariables.SNotificationMusterBody
		End Get
		Set(ByVal Value As String)
			' Message text of any length is cached and saved unchanged; no placeholders are
			' expanded in this property.
			Me.m_SettingsVariables.SNotificationMusterBody = Value
			Me.SaveSettingToDB("notification_muster_body", Me.m_SettingsVariables.SNotificationMusterBody)
		End Set
	End Property

	Public Property NotifyCancelBody() As String
		Get
			Return Me.m_SettingsVariables.SNotificationMusterCancel
		End Get
		Set(ByVal Value As String)
			' This property is backed by SNotificationMusterCancel and saved under
			' "notification_muster_cancel", so the stored key lacks the word "body"; search by
			' key, not property name, when inspecting stored settings.
			Me.m_SettingsVariables.SNotificationMusterCancel = Value
			Me.SaveSettingToDB("notification_muster_cancel", Me.m_SettingsVariables.SNotificationMusterCancel)
		End Set
	End Property

	Public Property NotifyMusterResponse() As String
		Get
			Return Me.m_SettingsVariables.SNotificationMusterResponse
		End Get
		Set(ByVal Value As String)
			' The response text is cached and saved verbatim, with the same assign-then-save order
			' as the other setters.
			Me.m_SettingsVariables.SNotificationMusterResponse = Value
			Me.SaveSettingToDB("notification_muster_response", Me.m_SettingsVariables.SNotificationMusterResponse)
		End Set
	End Property

	Public Property NotifySOSResponse() As String
		Get
			Return Me.m_SettingsVariables.SNotificationSOSResponse
		End Get
		Set(ByVal Value As String)
			' The SOS response text follows the same pattern and gets no trimming or empty-string
			' check.
			Me.m_SettingsVariables.SNotificationSOSResponse = Value
			Me.SaveSettingToDB("notification_sos_response", Me.m_SettingsVariables.SNotificationSOSResponse)
		End Set
	End Property

	Public Property AlertTypeOnMuster() As Integer
		Get
			Return Me.m_SettingsVariables.IAlertTypeOnMuster
		End Get
		Set(ByVal Value As Integer)
			' Alert types are plain Integers with no range check, so any value, negative ones
			' included, is cached and saved as given.
			Me.m_SettingsVariables.IAlertTypeOnMuster = Value
			Me.SaveSettingToDB("alert_type_muster", Me.m_SettingsVariables.IAlertTypeOnMuster)
		End Set
	End Property

	Public Property AlertTypeOnRFIDError() As Integer
		Get
			Return Me.m_SettingsVariables.IAlertTypeOnRFIDError
		End Get
		Set(ByVal Value As Integer)
			Me.m_SettingsVariables.IAlertTypeOnRFIDError = Value
			' Saved under "alert_type_rfid_error"; the property name and key differ only in casing
			' and separators.
			Me.SaveSettingToDB("alert_type_rfid_error", Me.m_SettingsVariables.IAlertTypeOnRFIDError)
		End Set
	End Property

	Public Property AlertTypeOnDataManagerError() As Integer
		Get
			Return Me.m_SettingsVariables.IAlertTypeOnDataManagerError
		End Get
		Set(ByVal Value As Integer)
			Me.m_SettingsVariables.IAlertTypeOnDataManagerError = Value
			' The key shortens the name to "alert_type_dm_error", unlike the property and field,
			' which spell out DataManager.
			Me.SaveSettingToDB("alert_type_dm_error", Me.m_SettingsVariables.IAlertTypeOnDataManagerError)
		End Set
	End Property

	Public Property AlertTypeOnPanic() As Integer
		Get
			Return Me.m_SettingsVariables.IAlertTypeOnPanic
		End Get
		Set(ByVal Value As Integer)
			Me.m_SettingsVariables.IAlertTypeOnPanic = Value
			' Same unchecked Integer pattern as the other alert types; the meaning of each number
			' is decided by the code that reads it.
			Me.SaveSettingToDB("alert_type_panic", Me.m_SettingsVariables.IAlertTypeOnPanic)
		End Set
	End Property

	Public Property RFIDDownloadInterval() As Integer
		Get
			Return Me.m_SettingsVariables.IRFIDDownloadInterval
		End Get
		Set(ByVal Value As Integer)
			' Example: assigning 30 stores 30 in IRFIDDownloadInterval, then passes 30 to
			' SaveSettingToDB under "rfid_download_interval"; zero or negative values are not
			' rejected here.
			Me.m_SettingsVariables.IRFIDDownloadInterval = Value
			Me.SaveSettingToDB("rfid_download_interval", Me.m_SettingsVariables.IRFIDDownloadInterval)
		End Set
	End Property

	Public Property RFIDDTrendIntervalms() As Integer
		Get
			Return Me.m_SettingsVariables.IRFIDTrendIntervalms
		End Get
		Set(ByVal Value As Integer)
			' The property name carries a doubled D and an "ms" suffix, but the key is
			' "rfid_trend_interval" with no unit in it.
			Me.m_SettingsVariables.IRFIDTrendIntervalms = Value
			Me.SaveSettingToDB("rfid_trend_interval", Me.m_SettingsVariables.IRFIDTrendIntervalms)
		End Set
	End Property

	Public Property RFIDTrendPercentageThreshold() As Integer
		Get
			Return Me.m_SettingsVariables.IRFIDTrendPercentageThreshold
		End Get
		Set(ByVal Value As Integer)
			' No clamping to a percentage range is done, so a value such as 150 or -5 is cached
			' and saved as given.
			Me.m_SettingsVariables.IRFIDTrendPercentageThreshold = Value
			Me.SaveSettingToDB("rfid_trend_percentage_threshold", Me.m_SettingsVariables.IRFIDTrendPercentageThreshold)
		End Set
	End Property

	Public Property RFIDTrendThresholdMinScans() As Integer
		Get
			Return Me.m_SettingsVariables.IRFIDTrendThresholdMinScans
		End Get
		Set(ByVal Value As Integer)
			' The minimum scan count is an unchecked Integer; zero is accepted and stored.
			Me.m_SettingsVariables.IRFIDTrendThresholdMinScans = Value
			Me.SaveSettingToDB("rfid_trend_threshold_min_scans", Me.m_SettingsVariables.IRFIDTrendThresholdMinScans)
		End Set
	End Property

	Public Property RFIDEvaluationInterval() As Integer
		Get
			Return Me.m_SettingsVariables.IRFIDEvaluationInterval
		End Get
		Set(ByVal Value As Integer)
			' The evaluation interval is saved under "rfid_evaluation_interval" with no bounds
			' check.
			Me.m_SettingsVariables.IRFIDEvaluationInterval = Value
			Me.SaveSettingToDB("rfid_evaluation_interval", Me.m_SettingsVariables.IRFIDEvaluationInterval)
		End Set
	End Property

	Public Property RFIDEvaluationMethod() As Integer
		Get
			Return Me.m_SettingsVariables.IRFIDEvaluationMethod
		End Get
		Set(ByVal Value As Integer)
			' The method is stored as a bare Integer; this property does not check which values
			' are meaningful.
			Me.m_SettingsVariables.IRFIDEvaluationMethod = Value
			Me.SaveSettingToDB("rfid_evaluation_method", Me.m_SettingsVariables.IRFIDEvaluationMethod)
		End Set
	End Property

	Public Property RfidSmoothingCoefficient() As Decimal
		Get
			Return Me.m_SettingsVariables.DRFIDSmoothingCoefficient
		End Get
		Set(ByVal Value As Decimal)
			' The coefficient stays a Decimal all the way to SaveSettingToDB; no range is
			' enforced, so values outside any expected bounds pass through.
			Me.m_SettingsVariables.DRFIDSmoothingCoefficient = Value
			Me.SaveSettingToDB("rfid_smoothing_coefficient", Me.m_SettingsVariables.DRFIDSmoothingCoefficient)
		End Set
	End Property

	Public Property RFIDNullValuesToAverageScans() As Integer
		Get
			Return Me.m_SettingsVariables.IRFIDNullValuesToAverageScans
		End Get
		Set(ByVal Value As Integer)
			' The count is cached and saved as given; negative counts are not rejected here.
			Me.m_SettingsVariables.IRFIDNullValuesToAverageScans = Value
			Me.SaveSettingToDB("rfid_null_values_to_average_scans", Me.m_SettingsVariables.IRFIDNullValuesToAverageScans)
		End Set
	End Property

	Public Property RFIDNullValuesToTrim() As Integer
		Get
			Return Me.m_SettingsVariables.IRFIDNullValuesToTrim
		End Get
		Set(ByVal Value As Integer)
			' Same unchecked Integer pattern as the setting above, saved under
			' "rfid_null_values_to_trim".
			Me.m_SettingsVariables.IRFIDNullValuesToTrim = Value
			Me.SaveSettingToDB("rfid_null_values_to_trim", Me.m_SettingsVariables.IRFIDNullValuesToTrim)
		End Set
	End Property

	Public Property RFIDMinSecondsBetweenActivities() As Integer
		Get
			Return Me.m_SettingsVariables.IRFIDMinimumSecondsBetweenActivities
		End Get
		Set(ByVal Value As Integer)
			' The property says "Min" while the field says "Minimum"; the key follows the property
			' with "rfid_min_seconds_between_activities".
			Me.m_SettingsVariables.IRFIDMinimumSecondsBetweenActivities = Value
			Me.SaveSettingToDB("rfid_min_seconds_between_activities", Me.m_SettingsVariables.IRFIDMinimumSecondsBetweenActivities)
		End Set
	End Property

	Public Property RFIDRequireActivityFromEntryAndExit() As Boolean
		Get
			Return Me.m_SettingsVariables.BRFIDRequireActivityFromEntryAndExit
		End Get
		Set(ByVal Value As Boolean)
			' The flag is cached and then saved; if the save fails, the cached value still holds
			' the new setting.
			Me.m_SettingsVariables.BRFIDRequireActivityFromEntryAndExit = Value
			Me.SaveSettingToDB("rfid_require_activity_from_entry_and_exit", Me.m_SettingsVariables.BRFIDRequireActivityFromEntryAndExit)
		End Set
	End Property

	Public Property RFIDDebug() As Boolean
		Get
			Return Me.m_SettingsVariables.BRFIDDebug
		End Get
		Set(ByVal Value As Boolean)
			' Saved under the short key "rfid_debug"; this property does nothing beyond caching
			' and persisting the flag.
			Me.m_SettingsVariables.BRFIDDebug = Value
			Me.SaveSettingToDB("rfid_debug", Me.m_SettingsVariables.BRFIDDebug)
		End Set
	End Property

	Public Property RFIDEnableWiegandBadgeConversion() As Boolean
		Get
			Return Me.m_SettingsVariables.BRFIDEnableWiegandBadgeConversion
		End Get
		Set(ByVal Value As Boolean)
			' Toggling this flag only records the setting; no badge data is converted inside this
			' property.
			Me.m_SettingsVariables.BRFIDEnableWiegandBadgeConversion = Value
			Me.SaveSettingToDB("rfid_enable_wiegand_badge_conversion", Me.m_SettingsVariables.BRFIDEnableWiegandBadgeConversion)
		End Set
	End Property

	Public Property DisplayTimeSinceLastSeenTimestamp() As Boolean
		Get
			Return Me.m_SettingsVariables.BDisplayTimeSinceLastSeenTimeStamp
		End Get
		Set(ByVal Value As Boolean)
			' The field spells the name "TimeStamp" with a capital S while the property uses
			' "Timestamp"; the key is all lower case.
			Me.m_SettingsVariables.BDisplayTimeSinceLastSeenTimeStamp = Value
			Me.SaveSettingToDB("display_time_since_last_seen_timestamp", Me.m_SettingsVariables.BDisplayTimeSinceLastSeenTimeStamp)
		End Set
	End Property

	Public Property EnableServerVersionCache() As Boolean
		Get
			Return Me.m_SettingsVariables.BEnableServerVersionCache
		End Get
		Set(ByVal Value As Boolean)
			' Assigning this flag does not clear or build any cache here; it only caches and saves
			' the Boolean.
			Me.m_SettingsVariables.BEnableServerVersionCache = Value
			Me.SaveSettingToDB("enable_server_version_cache", Me.m_SettingsVariables.BEnableServerVersionCache)
		End Set
	End Property

	Public Property ShowFacilityCodeInGrid() As Boolean
		Get
			Return Me.m_SettingsVariables.BShowFacilityCodeInGrid
		End Get
		Set(ByVal Value As Boolean)
			' The grid display flags here and below each map one-to-one to a field and a
			' "show_..._in_grid" key.
			Me.m_SettingsVariables.BShowFacilityCodeInGrid = Value
			Me.SaveSettingToDB("show_facility_code_in_grid", Me.m_SettingsVariables.BShowFacilityCodeInGrid)
		End Set
	End Property

	Public Property ShowBadgeExternalIDInGrid() As Boolean
		Get
			Return Me.m_SettingsVariables.BShowBadgeExternalIdInGrid
		End Get
		Set(ByVal Value As Boolean)
			Me.m_SettingsVariables.BShowBadgeExternalIdInGrid = Value
			Me.SaveSettingToDB("show_badge_external_id_in_grid", Me.m_SettingsVariables.BShowBadgeExternalIdInGrid)
		End Set
	End Property

	Public Property ShowBadgePINInGrid() As Boolean
		Get
			Return Me.m_SettingsVariables.BShowBadgePINInGrid
		End Get
		Set(ByVal Value As Boolean)
			' The key is "show_badge_pin_in_grid", all lower case, though the property capitalises
			' PIN.
			Me.m_SettingsVariables.BShowBadgePINInGrid = Value
			Me.SaveSettingToDB("show_badge_pin_in_grid", Me.m_SettingsVariables.BShowBadgePINInGrid)
		End Set
	End Property

	Public Property SyncUsersWithoutBadges() As Boolean
		Get
			Return Me.m_SettingsVariables.BSyncUsersWithoutBadges
		End Get
		Set(ByVal Value As Boolean)
			' Stored under "sync_users_without_badges"; no sync runs as a result of this
			' assignment.
			Me.m_SettingsVariables.BSyncUsersWithoutBadges = Value
			Me.SaveSettingToDB("sync_users_without_badges", Me.m_SettingsVariables.BSyncUsersWithoutBadges)
		End Set
	End Property

	Public Property WatchLists() As Boolean
		Get
			Return Me.m_SettingsVariables.BWatchLists
		End Get
		Set(ByVal Value As Boolean)
			Me.m_SettingsVariables.BWatchLists = Value
			' The property WatchLists is saved under "enable_watch_lists", so its key carries an
			' "enable_" prefix the property name lacks.
			Me.SaveSettingToDB("enable_watch_lists", Me.m_SettingsVariables.BWatchLists)
		End Set
	End Property

	Public Property InterpretRawBadgeEnabled() As Boolean
		Get
			Return Me.m_SettingsVariables.BInterpretRawBadgeEnabled
		End Get
		Set(ByVal Value As Boolean)
			Me.m_SettingsVariables.BInterpretRawBadgeEnabled = Value
			Me.SaveSettingToDB("interpret_raw_badge_enabled", Me.m_SettingsVariables.BInterpretRawBadgeEnabled)
		End Set
	End Property

	Public Property InterpretRawBadgeSeconds() As Integer
		Get
			Return Me.m_SettingsVariables.IInterpretRawBadgeSeconds
		End Get
		Set(ByVal Value As Integer)
			' The seconds value is an unchecked Integer; zero and negative values are cached and
			' saved as given.
			Me.m_SettingsVariables.IInterpretRawBadgeSeconds = Value
			Me.SaveSettingToDB("interpret_raw_badge_seconds", Me.m_SettingsVariables.IInterpretRawBadgeSeconds)
		End Set
	End Property

	Public Property EnableMusterEmails() As Boolean
		Get
			Return Me.m_SettingsVariables.BEnableMusterEmails
		End Get
		Set(ByVal Value As Boolean)
			Me.m_SettingsVariables.BEnableMusterEmails = Value
			Me.SaveSettingToDB("enable_muster_emails", Me.m_SettingsVariables.BEnableMusterEmails)
		End Set
	End Property

	Public Property MusterEmails() As String
		Get
			Return Me.m_SettingsVariables.SMusterEmails
		End Get
		Set(ByVal Value As String)
			' All addresses share one String; nothing here splits the text or validates an
			' address.
			Me.m_SettingsVariables.SMusterEmails = Value
			Me.SaveSettingToDB("muster_emails", Me.m_SettingsVariables.SMusterEmails)
		End Set
	End Property

	Public Property MusterReportName() As String
		Get
			Return Me.m_SettingsVariables.SMusterReportName
		End Get
		Set(ByVal Value As String)
			' The report name is stored as text only; no check is made that such a report exists.
			Me.m_SettingsVariables.SMusterReportName = Value
			Me.SaveSettingToDB("muster_report_name", Me.m_SettingsVariables.SMusterReportName)
		End Set
	End Property

	Public Property PrintVisitorBadgesOnCheckin() As Boolean
		Get
			Return Me.m_SettingsVariables.BPrintVisitorBadgesOnCheckin
		End Get
		Set(ByVal Value As Boolean)
			Me.m_SettingsVariables.BPrintVisitorBadgesOnCheckin = Value
			Me.SaveSettingToDB("print_visitor_badges_on_checkin", Me.m_SettingsVariables.BPrintVisitorBadgesOnCheckin)
		End Set
	End Property

	Public Property BadgePrintResolution() As Integer
		Get
			Return Me.m_SettingsVariables.IBadgePrintResolution
		End Get
		Set(ByVal Value As Integer)
			' Resolution is an unchecked Integer passed straight to storage.
			Me.m_SettingsVariables.IBadgePrintResolution = Value
			Me.SaveSettingToDB("badge_print_resolution", Me.m_SettingsVariables.IBadgePrintResolution)
		End Set
	End Property

	Public Property FillInBadBadgeScans() As Boolean
		Get
			Return Me.m_SettingsVariables.BFillInBadBadgeScans
		End Get
		Set(ByVal Value As Boolean)
			Me.m_SettingsVariables.BFillInBadBadgeScans = Value
			Me.SaveSettingToDB("fill_in_bad_badge_scans", Me.m_SettingsVariables.BFillInBadBadgeScans)
		End Set
	End Property

	Public Property EnforceStrictPassword() As Boolean
		Get
			Return Me.m_SettingsVariables.BEnforceStrictPassword
		End Get
		Set(ByVal Value As Boolean)
			' Turning this flag on does not re-check existing passwords here; it only caches and
			' saves the Boolean.
			Me.m_SettingsVariables.BEnforceStrictPassword = Value
			Me.SaveSettingToDB("enforce_strict_password", Me.m_SettingsVariables.BEnforceStrictPassword)
		End Set
	End Property

	Public Property PasswordExpirationDays() As Integer
		Get
			Return Me.m_SettingsVariables.IPasswordExpirationDays
		End Get
		Set(ByVal Value As Integer)
			' An expiration of zero or a negative number of days is accepted and saved as given.
			Me.m_SettingsVariables.IPasswordExpirationDays = Value
			Me.SaveSettingToDB("password_expiration_days", Me.m_SettingsVariables.IPasswordExpirationDays)
		End Set
	End Property

	Public Property EnableGenderField() As Boolean
		Get
			Return Me.m_SettingsVariables.BEnableGenderField
		End Get
		Set(ByVal Value As Boolean)
			Me.m_SettingsVariables.BEnableGenderField = Value
			Me.SaveSettingToDB("enable_gender_field", Me.m_SettingsVariables.BEnableGenderField)
		End Set
	End Property

	Public Property ShowDoorGPSCoordinates() As Boolean
		Get
			Return Me.m_SettingsVariables.BShowDoorGPSCoordinates
		End Get
		Set(ByVal Value As Boolean)
			Me.m_SettingsVariables.BShowDoorGPSCoordinates = Value
			Me.SaveSettingToDB("show_door_gps_coordinates", Me.m_SettingsVariables.BShowDoorGPSCoordinates)
		End Set
	End Property

	Public Property ShowGPSColumnsInActivityHistory() As Boolean
		Get
			Return Me.m_SettingsVariables.BShowGPSColumnsInActivityHistory
		End Get
		Set(ByVal Value As Boolean)
			Me.m_SettingsVariables.BShowGPSColumnsInActivityHistory = Value
			Me.SaveSettingToDB("show_gps_columns_in_activity_history", Me.m_SettingsVariables.BShowGPSColumnsInActivityHistory)
		End Set
	End Property

	Public Property TimeBetweenEmailBatches() As Integer
		Get
			Return Me.m_SettingsVariables.TimeBetweenEmailBatches
		End Get
		Set(ByVal Value As Integer)
			' Unlike most fields here, TimeBetweenEmailBatches has no type prefix, and this code
			' states no unit for the number.
			Me.m_SettingsVariables.TimeBetweenEmailBatches = Value
			Me.SaveSettingToDB("time_between_email_batches", Me.m_SettingsVariables.TimeBetweenEmailBatches)
		End Set
	End Property

	Public Property MaxTimeToHoldEmail() As Integer
		Get
			Return Me.m_SettingsVariables.IMaxTimeToHoldEmail
		End Get
		Set(ByVal Value As Integer)
			Me.m_SettingsVariables.IMaxTimeToHoldEmail = Value
			Me.SaveSettingToDB("max_time_to_hold_email", Me.m_SettingsVariables.IMaxTimeToHoldEmail)
		End Set
	End Property

	Public Property SendEmailIfNotSeen() As Integer
		Get
			Return Me.m_SettingsVariables.ISendEmailIfNotSeen
		End Get
		Set(ByVal Value As Integer)
			' Although the name reads like an action, this is an Integer setting that is only
			' cached and saved.
			Me.m_SettingsVariables.ISendEmailIfNotSeen = Value
			Me.SaveSettingToDB("send_email_if_not_seen", Me.m_SettingsVariables.ISendEmailIfNotSeen)
		End Set
	End Property

	Public Property DataManagerFolder() As String
		Get
			Return Me.m_SettingsVariables.DataManagerFolder
		End Get
		Set(ByVal Value As String)
			' The folder path is kept as text; no existence check or folder creation happens in
			' this setter.
			Me.m_SettingsVariables.DataManagerFolder = Value
			Me.SaveSettingToDB("data_manager_folder", Me.m_SettingsVariables.DataManagerFolder)
		End Set
	End Property

	Public Property UpdatedDefaultReportLocation() As String
		Get
			Return Me.m_SettingsVariables.UpdatedDefaultReportLocation
		End Get
		Set(ByVal Value As String)
			' Report paths are saved as given, with no path normalisation or trailing-separator
			' handling.
			Me.m_SettingsVariables.UpdatedDefaultReportLocation = Value
			Me.SaveSettingToDB("updated_default_report_location", Me.m_SettingsVariables.UpdatedDefaultReportLocation)
		End Set
	End Property

	Public Property UpdatedDefaultReportFilesLocation() As String
		Get
			Return Me.m_SettingsVariables.UpdatedDefaultReportFilesLocation
		End Get
		Set(ByVal Value As String)
			Me.m_SettingsVariables.UpdatedDefaultReportFilesLocation = Value
			Me.SaveSettingToDB("updated_default_report_files_location", Me.m_SettingsVariables.UpdatedDefaultReportFilesLocation)
		End Set
	End Property

	Public Property ThumbnailQuality() As Integer
		Get
			Return Me.m_SettingsVariables.ThumbnailQuality
		End Get
		Set(ByVal Value As Integer)
			' Quality is an unchecked Integer; any value is cached and saved.
			Me.m_SettingsVariables.ThumbnailQuality = Value
			Me.SaveSettingToDB("thumbnail_quality", Me.m_SettingsVariables.ThumbnailQuality)
		End Set
	End Property

	Public Property ThumbnailSize() As Integer
		Get
			Return Me.m_SettingsVariables.ThumbnailSize
		End Get
		Set(ByVal Value As Integer)
			' Size is stored as a single Integer with no bounds check.
			Me.m_SettingsVariables.ThumbnailSize = Value
			Me.SaveSettingToDB("thumbnail_size", Me.m_SettingsVariables.ThumbnailSize)
		End Set
	End Property

	Public Property HandheldSetupNumberDevices() As Integer
		Get
			Return Me.m_SettingsVariables.HandheldSetupNumberDevices
		End Get
		Set(ByVal Value As Integer)
			' The device count may be zero or negative here; nothing in this setter rejects it.
			Me.m_SettingsVariables.HandheldSetupNumberDevices = Value
			Me.SaveSettingToDB("handheld_setup_number_devices", Me.m_SettingsVariables.HandheldSetupNumberDevices)
		End Set
	End Property

	Public Property HandheldSetupPrefixName() As String
		Get
			Return Me.m_SettingsVariables.HandheldSetupPrefixName
		End Get
		Set(ByVal Value As String)
			' The prefix text is cached and saved unchanged, including an empty string or Nothing.
			Me.m_SettingsVariables.HandheldSetupPrefixName = Value
			Me.SaveSettingToDB("handheld_setup_prefix_name", Me.m_SettingsVariables.HandheldSetupPrefixName)
		End Set
	End Property

End Class
