' Holds the server's program settings in one cSettingsVariables object and exposes each setting as
' a property whose setter first changes the in-memory value and then passes a fixed database key
' and the new value to SaveSettingToDB. The constructor either adopts a caller's settings object
' or builds one and fills it through FillVariables; if that load fails it logs and throws. If a
' setting was flagged missing, it then writes every setting back in one transaction. Data manager
' configuration is a list of hashtables, one per data manager and identified by its "dm_guid"
' entry. LoadDataManagerTableStates overlays name/value rows from a table onto that list, and two
' read-only checks scan it. Getters read straight from the shared settings object, so every holder
' of that object sees the same values.
Imports XPressEntry
Imports Ralvaria.Utilities

Partial Public Class cProgramSettings
    ''' <summary>
    ''' Single store for every setting value; all the properties below read and write this instance,
    ''' and AllVariables hands out the same reference.
    ''' </summary>
    Private m_SettingsVariables As cSettingsVariables = Nothing
    Private m_db As cDb = Nothing
    Private m_settingsUpdateCmd As System.Data.Common.DbCommand
    Private m_settingsInsertCmd As System.Data.Common.DbCommand

    Private m_bWaitToUpdateDB As Boolean = False

    Private objSettingsSyncLockVariable As New Object

    ''' <summary>
    ''' The constructor checks this after loading; when True it resets it to False and rewrites all
    ''' settings through SaveAllSettingsInTransaction.
    ''' </summary>
    Private m_AtLeastOneSettingMissingWhenLoading As Boolean = False

    Public proper As Object

    ''' <summary>
    ''' Passing Nothing for the settings forces the other constructor to build and load a fresh
    ''' settings object through FillVariables.
    ''' </summary>
    Public Sub New(ByVal db As cDb)
        Me.New(db, Nothing)

    End Sub

    Public Sub New(ByVal db As cDb, ByVal settings As cSettingsVariables)
        'we really need settings
        Dim err As String = ""

        m_db = db

        ' Only the no-settings path loads anything; a supplied settings object is taken as already
        ' filled.
        If settings Is Nothing Then
            m_SettingsVariables = New cSettingsVariables
            ' FillVariables reports failure by returning False and putting its message in err,
            ' which is then both logged and used as the exception text, so construction never
            ' completes with a failed load.
            If Not FillVariables(err) Then
                Ralvaria.Utilities.Logging.DatabaseLogger.AddToDatabaseLog(err, Ralvaria.Utilities.Logging.LOG_TYPE.Error)
                Throw New Exception(err)
            End If
        Else
            ' cSettingsVariables is a reference type, so the caller's object is shared rather than
            ' copied: later property sets here change the caller's instance as well.
            m_SettingsVariables = settings
        End If

        ' The flag is cleared before the save, so a repeat of this check on the same instance does
        ' not trigger a second full rewrite.
        If m_AtLeastOneSettingMissingWhenLoading Then
            m_AtLeastOneSettingMissingWhenLoading = False

            SaveAllSettingsInTransaction()
        End If

    End Sub


    ''' <summary>
    ''' Returns the live settings object; assigning its members directly changes what the properties
    ''' return but skips SaveSettingToDB, so nothing reaches the database.
    ''' </summary>
    Public ReadOnly Property AllVariables() As cSettingsVariables
        Get
            Return m_SettingsVariables
        End Get
    End Property
    Public Property WaitToUpdateDB() As Boolean
        Get
            Return m_bWaitToUpdateDB
        End Get
        Set(value As Boolean)
            m_bWaitToUpdateDB = value
        End Set
    End Property
#Region "Variables"

    ''' <summary>
    ''' Every setter below follows the same order: update the in-memory field, then save under a
    ''' fixed key string. Because the field changes first, it holds the new value whatever the save
    ''' call does, and the key string, not the property name, is what identifies the stored value.
    ''' </summary>
    Public Property AllowEditingofExternalData() As Boolean
        Get
            Return m_SettingsVariables.BAllowEditingExternalData
        End Get
        Set(value As Boolean)
            m_SettingsVariables.BAllowEditingExternalData = value

            SaveSettingToDB("allow_editing_external_data", m_SettingsVariables.BAllowEditingExternalData)
        End Set
    End Property
    ''' <summary>
    ''' Kept as a String, unlike the SSL and occupancy ports, which are Integers; callers must
    ''' convert it themselves before using it as a number.
    ''' </summary>
    Public Property ServerPort As String
        Get
            Return m_SettingsVariables.XPressEntryServerPort
        End Get
        Set(value As String)
            m_SettingsVariables.XPressEntryServerPort = value

            SaveSettingToDB("xpress_entry_server_port", m_SettingsVariables.XPressEntryServerPort)
        End Set
    End Property

    Public Property ServerSSLPort() As Integer
        Get
            Return m_SettingsVariables.XPressEntryServerSSLPort
        End Get
        Set(value As Integer)
            m_SettingsVariables.XPressEntryServerSSLPort = value

            SaveSettingToDB("xpress_entry_server_ssl_port", m_SettingsVariables.XPressEntryServerSSLPort)
        End Set
    End Property

    Public Property WebSocketPushInterval As Integer
        Get
            Return m_SettingsVariables.WebSocketPushInterval
        End Get
        Set(value As Integer)
            m_SettingsVariables.WebSocketPushInterval = value
            SaveSettingToDB("websocket_push_interval", m_SettingsVariables.WebSocketPushInterval)

        End Set
    End Property

    ''' <summary>
    ''' Stored under the key "websocket_cert_thumbprint", which does not match the property name, so
    ''' search by the key when tracing where this value is read.
    ''' </summary>
    Public Property SSLCertThumbprint As String
        Get
            Return m_SettingsVariables.SSLCertThumbprint
        End Get
        Set(value As String)
            m_SettingsVariables.SSLCertThumbprint = value
            SaveSettingToDB("websocket_cert_thumbprint", m_SettingsVariables.SSLCertThumbprint)
        End Set
    End Property

    Public Property WebSocketSSL As Boolean
        Get
            Return m_SettingsVariables.WebSocketSSL
        End Get
        Set(value As Boolean)
            m_SettingsVariables.WebSocketSSL = value
            SaveSettingToDB("websocket_ssl_enabled", m_SettingsVariables.WebSocketSSL)

        End Set
    End Property

    Public Property SSLEnabled As Boolean
        Get
            Return m_SettingsVariables.SSLEnabled
        End Get
        Set(value As Boolean)
            m_SettingsVariables.SSLEnabled = value
            SaveSettingToDB("ssl_enabled", m_SettingsVariables.SSLEnabled)
        End Set
    End Property

    Public Property AllowHTTPWhileSSL As Boolean
        Get
            Return m_SettingsVariables.AllowHTTPWhileSSL
        End Get
        Set(value As Boolean)
            m_SettingsVariables.AllowHTTPWhileSSL = value
            SaveSettingToDB("allow_http_while_ssl", m_SettingsVariables.AllowHTTPWhileSSL)
        End Set
    End Property

    Public Property UseLegacyHTTPServer As Boolean
        Get
            Return m_SettingsVariables.UseLegacyHTTPServer
        End Get
        Set(value As Boolean)
            m_SettingsVariables.UseLegacyHTTPServer = value
            SaveSettingToDB("use_legacy_http_server", m_SettingsVariables.UseLegacyHTTPServer)
        End Set
    End Property

    Public Property WebOccupancyPort() As Integer
        Get
            Return m_SettingsVariables.WebOccupancyPort
        End Get
        Set(value As Integer)
            m_SettingsVariables.WebOccupancyPort = value

            SaveSettingToDB("xpress_entry_web_occupancy_port", m_SettingsVariables.WebOccupancyPort)
        End Set
    End Property

    Public Property UpdateUserCurrentZoneOnVerify() As Boolean
        Get
            Return m_SettingsVariables.UpdateUserCurrentZoneOnVerify
        End Get
        Set(value As Boolean)
            m_SettingsVariables.UpdateUserCurrentZoneOnVerify = value

            SaveSettingToDB("update_user_current_zone_on_verify", m_SettingsVariables.UpdateUserCurrentZoneOnVerify)
        End Set
    End Property

    ''' <summary>
    ''' Overlays per-data-manager state rows onto the existing DataManagerSettingsList hashtables.
    ''' For each non-deleted row, every hashtable whose "dm_guid" equals the row's dm_guid gets an
    ''' entry named by the row's name column and set to its value column, with database nulls turned
    ''' into empty strings. Rows whose guid matches no hashtable are ignored. The result is assigned
    ''' True at the start and never changed, so callers always get True, and nothing here is saved
    ''' back.
    ''' </summary>
    Public Function LoadDataManagerTableStates() As Boolean
        LoadDataManagerTableStates = True

        ' Opens its own cDb from the module-level connection string and type rather than using
        ' m_db.
        Dim dbLocal As New cDb(Ralvaria.DatabaseSync.modDatabase.g_sConn, cDb.GetDbConnNameType(Ralvaria.DatabaseSync.modDatabase.g_iConnType))
        Dim dt As DataTable = dbLocal.GetDataTableBySQL("SELECT * from datamanager_table_states WHERE deleted_at IS NULL")
        Dim dm_guid As Guid
        ' A Nothing or empty table leaves the settings untouched, including a Nothing list.
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            ' A list created here is empty, so the loop below finds no matching dm_guid and stores
            ' nothing; the new empty list remains.
            If m_SettingsVariables.DataManagerSettingsList Is Nothing Then
                m_SettingsVariables.DataManagerSettingsList = New List(Of Hashtable)
            End If
            For Each dr As DataRow In dt.Rows
                dm_guid = dr.Item("dm_guid")

                'find the matching dm_guid
                For Each htPart As Hashtable In m_SettingsVariables.DataManagerSettingsList
                    ' The entry is compared late-bound as Object against the Guid. A state row
                    ' with name "x" and a null value, for a matching guid, sets that hashtable's
                    ' "x" to an empty string and overwrites any earlier "x".
                    If htPart.Item("dm_guid") = dm_guid Then
                        htPart.Item(NullToString(dr.Item("name"), "")) = NullToString(dr.Item("value"), "")
                    End If
                Next

            Next
        End If
    End Function


    ''' <summary>
    ''' True as soon as one hashtable has "enable_data_manager" equal to True and a
    ''' "data_manager_type" other than 0. For example, a hashtable with enable_data_manager = True
    ''' and data_manager_type = 0 does not count, and neither does one without the enable key. A
    ''' Nothing settings object or list gives False.
    ''' </summary>
    Public ReadOnly Property IsAtLeastOneDataManagerEnabled() As Boolean
        Get
            If m_SettingsVariables Is Nothing Then Return False
            If m_SettingsVariables.DataManagerSettingsList Is Nothing Then Return False
            For Each htPair As Hashtable In m_SettingsVariables.DataManagerSettingsList
                If htPair.ContainsKey("enable_data_manager") AndAlso htPair.Item("enable_data_manager") = True AndAlso htPair.Item("data_manager_type") <> 0 Then Return True
            Next
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Default property, so callers can write settings(dmType). It reports whether any configured
    ''' data manager has this type, regardless of whether that data manager is enabled.
    ''' </summary>
    Default Public ReadOnly Property IsDataManagerSetup(ByVal dmType As DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE) As Boolean
        Get
            If m_SettingsVariables Is Nothing Then Return False
            If m_SettingsVariables.DataManagerSettingsList Is Nothing Then Return False
            For Each htPair As Hashtable In m_SettingsVariables.DataManagerSettingsList
                ' Uses Equals rather than =, so a stored value matches only when it boxes to the
                ' same type and value as dmType, not merely the same number.
                If htPair.ContainsKey("data_manager_type") AndAlso htPair.Item("data_manager_type").Equals(dmType) Then Return True
            Next
            Return False
        End Get
    End Property


    ''' <summary>
    ''' The getter creates an empty list when none exists, so callers never receive Nothing. It
    ''' returns the live list, so adding or editing hashtables in place changes memory only; the
    ''' list is persisted only when the setter is assigned.
    ''' </summary>
    Public Property DataManagerSettingsList() As List(Of Hashtable)
        Get
            If m_SettingsVariables.DataManagerSettingsList Is Nothing Then
                m_SettingsVariables.DataManagerSettingsList = New List(Of Hashtable)
            End If

            Return m_SettingsVariables.DataManagerSettingsList
        End Get
        Set(value As List(Of Hashtable))
            m_SettingsVariables.DataManagerSettingsList = value
            ' The whole list is serialized to one Base64 string through
            ' modGeneral.SerializeDatatoB64, and that single string is saved under
            ' "data_manager_settings_list".
            Dim dmSTR As String = modGeneral.SerializeDatatoB64(m_SettingsVariables.DataManagerSettingsList)
            SaveSettingToDB("data_manager_settings_list", dmSTR)
        End Set
    End Property

    Public Property LogLevelDataManager As Integer
        Get
            Return m_SettingsVariables.ILogLevelDataManager
        End Get
        Set(value As Integer)
            m_SettingsVariables.ILogLevelDataManager = value

            SaveSettingToDB("data_manager_log_level", m_SettingsVariables.ILogLevelDataManager)
        End Set
    End Property

    Public Property LogLevelDesktop As Integer
        Get
            Return m_SettingsVariables.ILogLevelDesktop
        End Get
        Set(value As Integer)
            m_SettingsVariables.ILogLevelDesktop = value

            SaveSettingToDB("desktop_log_level", m_SettingsVariables.ILogLevelDesktop)
        End Set
    End Property

    Public Property LogLevelRFID As Integer
        Get
            Return m_SettingsVariables.ILogLevelRFID
        End Get
        Set(value As Integer)
            m_SettingsVariables.ILogLevelRFID = value

            SaveSettingToDB("rfid_log_level", m_SettingsVariables.ILogLevelRFID)
        End Set
    End Property

    Public Property LogLevelService As Integer
        Get
            Return m_SettingsVariables.ILogLevelService
        End Get
        Set(value As Integer)
            m_SettingsVariables.ILogLevelService = value

            SaveSettingToDB("service_log_level", m_SettingsVariables.ILogLevelService)
        End Set
    End Property

    Public Property LogLevelHandheld As Integer
        Get
            Return m_SettingsVariables.ILogLevelHandheld
        End Get
        Set(value As Integer)
            m_SettingsVariables.ILogLevelHandheld = value

            SaveSettingToDB("handheld_log_level", m_SettingsVariables.ILogLevelHandheld)
        End Set
    End Property

    Public Property WiegandFormatData() As String
        Get
            Return m_SettingsVariables.WiegandFormatData
        End Get
        Set(value As String)
            ' The new text is saved and then passed to ReadWiegandFormats, so the parsed formats
            ' are rebuilt from exactly the value just stored.
            m_SettingsVariables.WiegandFormatData = value

            SaveSettingToDB("wiegand_format_file_data", m_SettingsVariables.WiegandFormatData)
            'reload
            ReadWiegandFormats(m_SettingsVariables.WiegandFormatData)
        End Set
    End Property

    Public Property AutoPrintOnEnroll() As Boolean
        Get
            Return m_SettingsVariables.AutoPrintOnEnroll
        End Get
        Set(value As Boolean)
            m_SettingsVariables.AutoPrintOnEnroll = value

            SaveSettingToDB("auto_print_on_enroll", m_SettingsVariables.AutoPrintOnEnroll)
        End Set
    End Property
    Public Property AutoGenerateOff As Boolean
        Get
            Return m_SettingsVariables.AutoGenerateOff
        End Get
        Set(value As Boolean)
            m_SettingsVariables.AutoGenerateOff = value
            SaveSettingToDB("auto_generate_off", m_SettingsVariables.AutoGenerateOff)
        End Set
    End Property
    Public Property AutoIncrementBadge As Boolean
        Get
            Return m_SettingsVariables.AutoIncrementBadge
        End Get
        Set(value As Boolean)
            m_SettingsVariables.AutoIncrementBadge = value
            SaveSettingToDB("auto_increment_badge", m_SettingsVariables.AutoIncrementBadge)
        End Set
    End Property
    Public Property AutoGenerateDecimal As Boolean
        Get
            Return m_SettingsVariables.AutoGenerateDecimal
        End Get
        Set(value As Boolean)
            m_SettingsVariables.AutoGenerateDecimal = value
            SaveSettingToDB("auto_generate_decimal", m_SettingsVariables.AutoGenerateDecimal)
        End Set
    End Property
    Public Property AutoGenerateHex As Boolean
        Get
            Return m_SettingsVariables.AutoGenerateHex
        End Get
        Set(value As Boolean)
            m_SettingsVariables.AutoGenerateHex = value
            SaveSettingToDB("auto_generate_hex", m_SettingsVariables.AutoGenerateHex)
        End Set
    End Property
    Public Property AutoGenerateMin As Integer
        Get
            Return m_SettingsVariables.AutoGenerateMin
        End Get
        Set(value As Integer)
            m_SettingsVariables.AutoGenerateMin = value
            SaveSettingToDB("auto_generate_min", m_SettingsVariables.AutoGenerateMin)
        End Set
    End Property
    Public Property AutoGenerateMax As Integer
        Get
            Return m_SettingsVariables.AutoGenerateMax
        End Get
        Set(value As Integer)
            m_SettingsVariables.AutoGenerateMax = value
            SaveSettingToDB("auto_generate_max", m_SettingsVariables.AutoGenerateMax)
        End Set
    End Property
    Public Property UserFieldsNotToSync As String
        Get
            Return m_SettingsVariables.UserFieldsNotToSync
        End Get
        Set(value As String)
            m_SettingsVariables.UserFieldsNotToSync = value
            SaveSettingToDB("user_fields_not_to_sync", m_SettingsVariables.UserFieldsNotToSync)
        End Set
    End Property
    Public Property Limit() As Integer
        Get
            Return m_SettingsVariables.Limit
        End Get
        Set(value As Integer)
            m_SettingsVariables.Limit = value

            SaveSettingToDB("limit", m_SettingsVariables.Limit)
        End Set
    End Property

    Public Property iPagination() As Integer
        Get
            Return m_SettingsVariables.IPagination
        End Get
        Set(value As Integer)
            m_SettingsVariables.IPagination = value

            SaveSettingToDB("pagination", m_SettingsVariables.IPagination)
        End Set
    End Property

    Public Property UseExpirationDTP() As Boolean
        Get
            Return m_SettingsVariables.BUseExpirationDTP
        End Get
        Set(value As Boolean)
            m_SettingsVariables.BUseExpirationDTP = value

            SaveSettingToDB("use_expiration_dtp", m_SettingsVariables.BUseExpirationDTP)
        End Set
    End Property

    ''' <summary>
    ''' Passed to SaveSettingToDB as a Decimal, while the neighbouring settings pass Integer,
    ''' Boolean or String values.
    ''' </summary>
    Public Property ExitUserAfterTime() As Decimal
        Get
            Return m_SettingsVariables.ExitUserAfterTime
        End Get
        Set(value As Decimal)
            m_SettingsVariables.ExitUserAfterTime = value

            SaveSettingToDB("exit_user_after_time", m_SettingsVariables.ExitUserAfterTime)
        End Set
    End Property
    ''' <summary>
    ''' The property, the field (AutoExitWithoutBadgeActivity) and the key
    ''' "auto_exit_without_activity" all use different names for the same setting.
    ''' </summary>
    Public Property AutoExitWithoutActivity() As Boolean
        Get
            Return m_SettingsVariables.AutoExitWithoutBadgeActivity
        End Get
        Set(value As Boolean)
            m_SettingsVariables.AutoExitWithoutBadgeActivity = value
            SaveSettingToDB("auto_exit_without_activity", m_SettingsVariables.AutoExitWithoutBadgeActivity)
        End Set
    End Property

    ''' <summary>
    ''' Held as one String, not a list, so any splitting of the IDs is left to the code that reads
    ''' it.
    ''' </summary>
    Public Property AutoExitBadgeTypeIDs() As String
        Get
            Return m_SettingsVariables.AutoExitBadgeTypeIDs
        End Get
        Set(value As String)
            m_SettingsVariables.AutoExitBadgeTypeIDs = value
            SaveSettingToDB("auto_exit_badge_type_ids", m_SettingsVariables.AutoExitBadgeTypeIDs)
        End Set
    End Property

    Public Property MainAppFunction As String
        Get
            Return m_SettingsVariables.MainAppFunction
        End Get
        Set(value As String)
            m_SettingsVariables.MainAppFunction = value
            SaveSettingToDB("main_app_function", m_SettingsVariables.MainAppFunction)
        End Set
    End Property
    Public Property RequireAdminToAddEdit As Boolean
        Get
            Return m_SettingsVariables.RequireAdminToAddEdit
        End Get
        Set(value As Boolean)
            m_SettingsVariables.RequireAdminToAddEdit = value
            SaveSettingToDB("require_admin_to_add_edit", m_SettingsVariables.RequireAdminToAddEdit)
        End Set
    End Property
    Public Property RequireReaderCredentials As Boolean
        Get
            Return m_SettingsVariables.RequireReaderCredentials
        End Get
        Set(value As Boolean)
            m_SettingsVariables.RequireReaderCredentials = value
            SaveSettingToDB("require_reader_credentials", m_SettingsVariables.RequireReaderCredentials)
        End Set
    End Property

    Public Property DefaultBadgeType() As Integer
        Get
            Return m_SettingsVariables.IDefaultBadgeType
        End Get
        Set(value As Integer)
            m_SettingsVariables.IDefaultBadgeType = value

            SaveSettingToDB("default_badge_type", m_SettingsVariables.IDefaultBadgeType)
        End Set
    End Property

    Public Property NCDoor() As String
        Get
            Return m_SettingsVariables.NCDoor
        End Get
        Set(value As String)
            m_SettingsVariables.NCDoor = value
            SaveSettingToDB("nc_door", m_SettingsVariables.NCDoor)
        End Set
    End Property

    Public Property NCUser() As String
        Get
            Return m_SettingsVariables.NCUser
        End Get
        Set(value As String)
            m_SettingsVariables.NCUser = value
            SaveSettingToDB("nc_user", m_SettingsVariables.NCUser)
        End Set
    End Property


    Public Property NCZone() As String
        Get
            Return m_SettingsVariables.NCZone
        End Get
        Set(value As String)
            m_SettingsVariables.NCZone = value
            SaveSettingToDB("nc_zone", m_SettingsVariables.NCZone)
        End Set
    End Property

    Public Property NCCompany() As String
        Get
            Return m_SettingsVariables.NCCompany
        End Get
        Set(value As String)
            m_SettingsVariables.NCCompany = value
            SaveSettingToDB("nc_company", m_SettingsVariables.NCCompany)
        End Set
    End Property

    Public Property NCPluralDoor() As String
        Get
            Return m_SettingsVariables.NCPluralDoor
        End Get
        Set(value As String)
            m_SettingsVariables.NCPluralDoor = value
            SaveSettingToDB("nc_plural_door", m_SettingsVariables.NCPluralDoor)
        End Set
    End Property

    Public Property NCPluralUser() As String
        Get
            Return m_SettingsVariables.NCPluralUser
        End Get
        Set(value As String)
            m_SettingsVariables.NCPluralUser = value
            SaveSettingToDB("nc_plural_user", m_SettingsVariables.NCPluralUser)
        End Set
    End Property


    Public Property NCPluralZone() As String
        Get
            Return m_SettingsVariables.NCPluralZone
        End Get
        Set(value As String)
            m_SettingsVariables.NCPluralZone = value
            SaveSettingToDB("nc_plural_zone", m_SettingsVariables.NCPluralZone)
        End Set
    End Property

    ''' <summary>
    ''' Saved under "nc_plural_company", which is singular unlike the property and field names.
    ''' </summary>
    Public Property NCPluralCompanies() As String
        Get
            Return m_SettingsVariables.NCPluralCompanies
        End Get
        Set(value As String)
            m_SettingsVariables.NCPluralCompanies = value
            SaveSettingToDB("nc_plural_company", m_SettingsVariables.NCPluralCompanies)
        End Set
    End Property

    Public Property NCFirstName() As String
        Get
            Return m_SettingsVariables.NCFirstName
        End Get
        Set(value As String)
            m_SettingsVariables.NCFirstName = value
            SaveSettingToDB("nc_first_name", m_SettingsVariables.NCFirstName)
        End Set
    End Property

    Public Property NCLastName() As String
        Get
            Return m_SettingsVariables.NCLastName
        End Get
        Set(value As String)
            m_SettingsVariables.NCLastName = value
            SaveSettingToDB("nc_last_name", m_SettingsVariables.NCLastName)
        End Set
    End Property


    ''' <summary>
    ''' Each read builds a new UDFWithType from the stored string, so changing the returned object
    ''' alters nothing; assign it back through the setter to keep a change.
    ''' </summary>
    Public Property NCUDF1() As Ralvaria.Models.UDFWithType
        Get
            Return New Ralvaria.Models.UDFWithType(m_SettingsVariables.UDF1)
        End Get
        Set(value As Ralvaria.Models.UDFWithType)
            ' Only the ToString form of the object is kept, so whatever UDFWithType does not write
            ' into that string is lost on the next read.
            m_SettingsVariables.UDF1 = value.ToString()
            SaveSettingToDB("xpe_ncudf1", m_SettingsVariables.UDF1.ToString())
        End Set
    End Property


    Public Property NCUDF2() As Ralvaria.Models.UDFWithType
        Get
            Return New Ralvaria.Models.UDFWithType(m_SettingsVariables.UDF2)
        End Get
        Set(value As Ralvaria.Models.UDFWithType)
            ' Saves the stored string directly; NCUDF1 calls ToString on the same String, which
            ' gives the same text, so both UDF settings persist alike.
            m_SettingsVariables.UDF2 = value.ToString()
            SaveSettingToDB("xpe_ncudf2", m_SettingsVariables.UDF2)
        End Set
    End Property


#End Region

End Class
