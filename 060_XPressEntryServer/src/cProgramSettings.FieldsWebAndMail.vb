' Exposes a block of program settings as properties, each backed by a field of the shared
' m_SettingsVariables object and saved under a fixed database key. Every getter reads only the
' in-memory field, and every setter first overwrites that field and then calls SaveSettingToDB
' with the key, the stored value, an empty string and two Nothing arguments. Because the field
' changes before the save call, later reads return the new value even if the save call raises an
' exception. Setters never compare against the current value, so assigning an unchanged value
' still causes a database write, and no setter here checks ranges or formats before storing.
Imports Ralvaria.Models

Partial Public Class cProgramSettings

    ''' <summary>
    ''' The field-definition settings keep their value as text: the setter stores value.ToString and
    ''' the getter builds a UDFWithType from that text on each read. Editing the object a getter
    ''' returns therefore leaves the stored setting unchanged until the object is assigned back
    ''' through the setter.
    ''' </summary>
    Public Property NCUDF3 As UDFWithType
        Get
            ' Each read constructs a new instance, so two reads never return the same object and
            ' comparing them with Is is always False.
            Return New UDFWithType(m_SettingsVariables.UDF3)
        End Get
        Set(ByVal value As UDFWithType)
            ' If value is Nothing, calling ToString throws before the field is assigned, so
            ' neither the in-memory setting nor the database is touched.
            m_SettingsVariables.UDF3 = value.ToString
            ' The key's numeric suffix matches the field number, and the same pattern runs through
            ' UDF10. The value written is the same text the getter later converts back into a
            ' UDFWithType.
            SaveSettingToDB("xpe_ncudf3", m_SettingsVariables.UDF3, "", Nothing, Nothing)
        End Set
    End Property

    Public Property NCUDF4 As UDFWithType
        Get
            Return New UDFWithType(m_SettingsVariables.UDF4)
        End Get
        Set(ByVal value As UDFWithType)
            m_SettingsVariables.UDF4 = value.ToString
            ' The field already holds the result of value.ToString, so the value saved is the same
            ' text stored in memory one line above.
            SaveSettingToDB("xpe_ncudf4", m_SettingsVariables.UDF4.ToString, "", Nothing, Nothing)
        End Set
    End Property

    Public Property NCUDF5 As UDFWithType
        Get
            Return New UDFWithType(m_SettingsVariables.UDF5)
        End Get
        Set(ByVal value As UDFWithType)
            m_SettingsVariables.UDF5 = value.ToString
            SaveSettingToDB("xpe_ncudf5", m_SettingsVariables.UDF5.ToString, "", Nothing, Nothing)
        End Set
    End Property

    Public Property NCUDF6 As UDFWithType
        Get
            Return New UDFWithType(m_SettingsVariables.UDF6)
        End Get
        Set(ByVal value As UDFWithType)
            m_SettingsVariables.UDF6 = value.ToString
            SaveSettingToDB("xpe_ncudf6", m_SettingsVariables.UDF6.ToString, "", Nothing, Nothing)
        End Set
    End Property

    Public Property NCUDF7 As UDFWithType
        Get
            Return New UDFWithType(m_SettingsVariables.UDF7)
        End Get
        Set(ByVal value As UDFWithType)
            m_SettingsVariables.UDF7 = value.ToString
            SaveSettingToDB("xpe_ncudf7", m_SettingsVariables.UDF7.ToString, "", Nothing, Nothing)
        End Set
    End Property

    Public Property NCUDF8 As UDFWithType
        Get
            Return New UDFWithType(m_SettingsVariables.UDF8)
        End Get
        Set(ByVal value As UDFWithType)
            m_SettingsVariables.UDF8 = value.ToString
            SaveSettingToDB("xpe_ncudf8", m_SettingsVariables.UDF8.ToString, "", Nothing, Nothing)
        End Set
    End Property

    Public Property NCUDF9 As UDFWithType
        Get
            Return New UDFWithType(m_SettingsVariables.UDF9)
        End Get
        Set(ByVal value As UDFWithType)
            m_SettingsVariables.UDF9 = value.ToString
            SaveSettingToDB("xpe_ncudf9", m_SettingsVariables.UDF9.ToString, "", Nothing, Nothing)
        End Set
    End Property

    Public Property NCUDF10 As UDFWithType
        Get
            Return New UDFWithType(m_SettingsVariables.UDF10)
        End Get
        Set(ByVal value As UDFWithType)
            m_SettingsVariables.UDF10 = value.ToString
            ' Last of the numbered definitions sharing this pattern; each has its own field and
            ' key, so changing one never affects another.
            SaveSettingToDB("xpe_ncudf10", m_SettingsVariables.UDF10.ToString, "", Nothing, Nothing)
        End Set
    End Property

    ''' <summary>
    ''' These definitions use the same UDFWithType text round-trip as the NCUDF properties but are
    ''' stored in separate fields and under keys of the form xpe_ncbdfN.
    ''' </summary>
    Public Property NCBDFWithType1 As UDFWithType
        Get
            Return New UDFWithType(m_SettingsVariables.BDFWithType1)
        End Get
        Set(ByVal value As UDFWithType)
            m_SettingsVariables.BDFWithType1 = value.ToString
            ' The saved key omits the WithType part of the property name, so search for the key as
            ' written here when tracing the stored value.
            SaveSettingToDB("xpe_ncbdf1", m_SettingsVariables.BDFWithType1.ToString, "", Nothing, Nothing)
        End Set
    End Property

    Public Property NCBDFWithType2 As UDFWithType
        Get
            Return New UDFWithType(m_SettingsVariables.BDFWithType2)
        End Get
        Set(ByVal value As UDFWithType)
            m_SettingsVariables.BDFWithType2 = value.ToString
            SaveSettingToDB("xpe_ncbdf2", m_SettingsVariables.BDFWithType2.ToString, "", Nothing, Nothing)
        End Set
    End Property

    Public Property NCBDFWithType3 As UDFWithType
        Get
            Return New UDFWithType(m_SettingsVariables.BDFWithType3)
        End Get
        Set(ByVal value As UDFWithType)
            m_SettingsVariables.BDFWithType3 = value.ToString
            SaveSettingToDB("xpe_ncbdf3", m_SettingsVariables.BDFWithType3.ToString, "", Nothing, Nothing)
        End Set
    End Property
    ''' <summary>
    ''' Specifies whether Occupant Highlighting is enabled on the control panel
    ''' </summary>
    Public Property HighlightOccupants As Boolean
        Get
            ' Returns only the in-memory flag; the database is not re-read on each access.
            Return m_SettingsVariables.HighlightOccupants
        End Get
        Set(ByVal value As Boolean)
            m_SettingsVariables.HighlightOccupants = value
            ' The Boolean is passed to SaveSettingToDB directly, the same as the other non-text
            ' settings in this file.
            SaveSettingToDB("highlight_occupants", m_SettingsVariables.HighlightOccupants, "", Nothing, Nothing)
        End Set
    End Property
    ''' <summary>
    ''' Determines how many seconds until occupancy highlighting should be disabled for color 1
    ''' </summary>
    Public Property OccupantHighlightDuration_1 As Integer
        Get
            Return m_SettingsVariables.OccupantHighlightDuration_1
        End Get
        Set(ByVal value As Integer)
            m_SettingsVariables.OccupantHighlightDuration_1 = value
            ' The value is kept as given, so zero or a negative number of seconds is stored
            ' unchanged; each of the three colour slots has its own independent duration.
            SaveSettingToDB("occupant_highlight_duration_1", m_SettingsVariables.OccupantHighlightDuration_1, "", Nothing, Nothing)
        End Set
    End Property
    ''' <summary>
    ''' Determines how many seconds until occupancy highlighting should be disabled for color 2
    ''' </summary>
    Public Property OccupantHighlightDuration_2 As Integer
        Get
            Return m_SettingsVariables.OccupantHighlightDuration_2
        End Get
        Set(ByVal value As Integer)
            m_SettingsVariables.OccupantHighlightDuration_2 = value
            SaveSettingToDB("occupant_highlight_duration_2", m_SettingsVariables.OccupantHighlightDuration_2, "", Nothing, Nothing)
        End Set
    End Property
    ''' <summary>
    ''' Determines how many seconds until occupancy highlighting should be disabled for color 3
    ''' </summary>
    Public Property OccupantHighlightDuration_3 As Integer
        Get
            Return m_SettingsVariables.OccupantHighlightDuration_3
        End Get
        Set(ByVal value As Integer)
            m_SettingsVariables.OccupantHighlightDuration_3 = value
            SaveSettingToDB("occupant_highlight_duration_3", m_SettingsVariables.OccupantHighlightDuration_3, "", Nothing, Nothing)
        End Set
    End Property
    ''' <summary>
    ''' Determines the color used for occupant highlighting in color slot 1 on the control panel
    ''' </summary>
    Public Property OccupantHighlightColor_1 As Color
        Get
            ' Returns the Color exactly as assigned, including a known-colour name such as Red,
            ' even though only its numeric form is saved.
            Return m_SettingsVariables.OccupantHighlightColor_1
        End Get
        Set(ByVal value As Color)
            m_SettingsVariables.OccupantHighlightColor_1 = value
            ' Only the 32-bit ARGB integer is saved; for example Color.Red.ToArgb() is &HFFFF0000,
            ' which is -65536 as a signed Integer because the alpha byte fills the top bits.
            SaveSettingToDB("occupant_highlight_color_1", m_SettingsVariables.OccupantHighlightColor_1.ToArgb(), "", Nothing, Nothing)
        End Set
    End Property
    ''' <summary>
    ''' Determines the color used for occupant highlighting in color slot 2 on the control panel
    ''' </summary>
    Public Property OccupantHighlightColor_2 As Color
        Get
            Return m_SettingsVariables.OccupantHighlightColor_2
        End Get
        Set(ByVal value As Color)
            m_SettingsVariables.OccupantHighlightColor_2 = value
            ' Same conversion as slot 1, so a fully opaque colour always saves as a negative
            ' Integer.
            SaveSettingToDB("occupant_highlight_color_2", m_SettingsVariables.OccupantHighlightColor_2.ToArgb(), "", Nothing, Nothing)
        End Set
    End Property
    ''' <summary>
    ''' Determines the color used for occupant highlighting in color slot 3 on the control panel
    ''' </summary>
    Public Property OccupantHighlightColor_3 As Color
        Get
            Return m_SettingsVariables.OccupantHighlightColor_3
        End Get
        Set(ByVal value As Color)
            m_SettingsVariables.OccupantHighlightColor_3 = value
            ' The three colour slots are independent fields and keys, so nothing here stops two
            ' slots from holding the same colour.
            SaveSettingToDB("occupant_highlight_color_3", m_SettingsVariables.OccupantHighlightColor_3.ToArgb(), "", Nothing, Nothing)
        End Set
    End Property

    Public Property DBVersion As Integer
        Get
            Return m_SettingsVariables.IDBVersion
        End Get
        Set(ByVal value As Integer)
            m_SettingsVariables.IDBVersion = value
            ' Stored as given with no comparison to the previous number, so a lower version is
            ' saved as readily as a higher one.
            SaveSettingToDB("db_version", m_SettingsVariables.IDBVersion, "", Nothing, Nothing)
        End Set
    End Property

    Public Property DatabaseName As String
        Get
            Return m_SettingsVariables.SDatabaseName
        End Get
        Set(ByVal value As String)
            m_SettingsVariables.SDatabaseName = value
            ' Changing this value only updates the setting; it does not open or switch any
            ' connection in this property.
            SaveSettingToDB("database_name", m_SettingsVariables.SDatabaseName, "", Nothing, Nothing)
        End Set
    End Property
    ''' <summary>
    ''' Determines the web path being used in the registry (If necessary, XPressEntry will be registered on this path after startup)
    ''' </summary>
    ''' <returns>The web path (registry key value)</returns>
    Public Property XPressEntryWebPath As String
        Get
            Return m_SettingsVariables.sWebPath
        End Get
        Set(ByVal value As String)
            m_SettingsVariables.sWebPath = value
            ' Only records the path in memory and in the database; any registration the summary
            ' mentions happens elsewhere, not in this setter.
            SaveSettingToDB("web_path", m_SettingsVariables.sWebPath, "", Nothing, Nothing)
        End Set
    End Property
    ''' <summary>
    ''' Determines whether XPressEntry should set up relative paths on startup for the API, subscription broker and mobile site
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public Property NginxEasySetup As Boolean
        Get
            Return m_SettingsVariables.bNginxEasySetup
        End Get
        Set(ByVal value As Boolean)
            m_SettingsVariables.bNginxEasySetup = value
            ' Setting the flag takes no immediate action here; per the summary, it is consulted at
            ' startup.
            SaveSettingToDB("nginx_easy_setup", m_SettingsVariables.bNginxEasySetup, "", Nothing, Nothing)
        End Set
    End Property
    ''' <summary>
    ''' Determines whether or not to offer non-SSL bindings for nginx paths.
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public Property NginxAllowHttp As Boolean
        Get
            Return m_SettingsVariables.bNginxAllowHttp
        End Get
        Set(ByVal value As Boolean)
            m_SettingsVariables.bNginxAllowHttp = value
            ' The HTTP and HTTPS flags are separate settings, so this code allows both to be False
            ' at once.
            SaveSettingToDB("nginx_allow_http", m_SettingsVariables.bNginxAllowHttp, "", Nothing, Nothing)
        End Set
    End Property
    ''' <summary>
    ''' Determines the non-secure port used for the IIS Express server used by NGINX
    ''' </summary>
    ''' <returns>Integer</returns>
    Public Property NginxHttpPort As Integer
        Get
            Return m_SettingsVariables.iNginxHttpPort
        End Get
        Set(ByVal value As Integer)
            m_SettingsVariables.iNginxHttpPort = value
            ' No range check is made, so a value outside 1 to 65535, or one equal to the HTTPS
            ' port, is stored as given.
            SaveSettingToDB("nginx_http_port", m_SettingsVariables.iNginxHttpPort, "", Nothing, Nothing)
        End Set
    End Property
    ''' <summary>
    ''' Determines whether or not to offer secure bindings for nginx paths
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public Property NginxUseHttps As Boolean
        Get
            Return m_SettingsVariables.bNginxUseHttps
        End Get
        Set(ByVal value As Boolean)
            m_SettingsVariables.bNginxUseHttps = value
            ' Independent of NginxAllowHttp; each flag is saved under its own key.
            SaveSettingToDB("nginx_use_https", m_SettingsVariables.bNginxUseHttps, "", Nothing, Nothing)
        End Set
    End Property
    ''' <summary>
    ''' Determines the secure port used for the IIS Express server used by NGINX
    ''' </summary>
    ''' <returns>Integer</returns>
    Public Property NginxHttpsPort As Integer
        Get
            Return m_SettingsVariables.iNginxHttpsPort
        End Get
        Set(ByVal value As Integer)
            m_SettingsVariables.iNginxHttpsPort = value
            ' Stored unchecked, like the HTTP port, so keeping the two ports distinct is up to the
            ' caller.
            SaveSettingToDB("nginx_https_port", m_SettingsVariables.iNginxHttpsPort, "", Nothing, Nothing)
        End Set
    End Property
    ''' <summary>
    ''' Determines the location of the certificate file for certs to be generated
    ''' </summary>
    ''' <returns>String</returns>
    Public Property NginxCertificatePath As String
        Get
            Return m_SettingsVariables.sNginxCertificatePath
        End Get
        Set(ByVal value As String)
            m_SettingsVariables.sNginxCertificatePath = value
            ' The path is saved as text without checking that the file exists.
            SaveSettingToDB("nginx_certificate_path", m_SettingsVariables.sNginxCertificatePath, "", Nothing, Nothing)
        End Set
    End Property
    ''' <summary>
    ''' Determines the location of the certificate key file for certs to be generated
    ''' </summary>
    ''' <returns>String</returns>
    Public Property NginxCertificateKeyPath As String
        Get
            Return m_SettingsVariables.sNginxCertificateKeyPath
        End Get
        Set(ByVal value As String)
            m_SettingsVariables.sNginxCertificateKeyPath = value
            ' Held separately from the certificate path, so the two can be changed one at a time
            ' and may briefly not match.
            SaveSettingToDB("nginx_certificate_key_path", m_SettingsVariables.sNginxCertificateKeyPath, "", Nothing, Nothing)
        End Set
    End Property

    ''' <summary>
    ''' Determines the json file used to load default data for readers.
    ''' (Must be in \data folder of program files directory)
    ''' </summary>
    ''' <returns>String filename</returns>
    Public Property ReaderDefaultDataFilename As String
        Get
            Return m_SettingsVariables.SReaderDefaultDataFilename
        End Get
        Set(ByVal value As String)
            m_SettingsVariables.SReaderDefaultDataFilename = value
            ' The summary's folder rule is not enforced here; any string, including a full path or
            ' an empty string, is saved as given.
            SaveSettingToDB("reader_default_data_filename", m_SettingsVariables.SReaderDefaultDataFilename, "", Nothing, Nothing)
        End Set
    End Property
    ''' <summary>
    ''' Determines the timestamp of the currently loaded default data for readers
    ''' </summary>
    ''' <returns>Date</returns>
    Public Property ReaderDefaultDataTimestamp As Date
        Get
            Return m_SettingsVariables.DtReaderDefaultDataTimestamp
        End Get
        Set(ByVal value As Date)
            m_SettingsVariables.DtReaderDefaultDataTimestamp = value
            ' The Date goes to SaveSettingToDB unchanged; how it is formatted for storage is
            ' decided inside that method.
            SaveSettingToDB("reader_default_data_timestamp", m_SettingsVariables.DtReaderDefaultDataTimestamp, "", Nothing, Nothing)
        End Set
    End Property

    Public Property iHttpTimeout As Integer
        Get
            Return m_SettingsVariables.IHttpTimeout
        End Get
        Set(ByVal value As Integer)
            m_SettingsVariables.IHttpTimeout = value
            ' No unit or bounds are applied here, so zero or a negative value is saved as given.
            SaveSettingToDB("http_timeout", m_SettingsVariables.IHttpTimeout, "", Nothing, Nothing)
        End Set
    End Property

    Public Property bUseRNExchange As Boolean
        Get
            Return m_SettingsVariables.BUseRNExchange
        End Get
        Set(ByVal value As Boolean)
            m_SettingsVariables.BUseRNExchange = value
            ' The key written does not mirror the property name letter for letter, so search
            ' stored settings by this key string.
            SaveSettingToDB("user_rn_exchange", m_SettingsVariables.BUseRNExchange, "", Nothing, Nothing)
        End Set
    End Property

    Public Property bEnqueueFreedomRequests As Boolean
        Get
            Return m_SettingsVariables.BEnqueueFreedomRequests
        End Get
        Set(ByVal value As Boolean)
            m_SettingsVariables.BEnqueueFreedomRequests = value
            ' Stored as a plain flag; setting it does not itself queue or release any request.
            SaveSettingToDB("enqueue_freedom_requests", m_SettingsVariables.BEnqueueFreedomRequests, "", Nothing, Nothing)
        End Set
    End Property

    Public Property sAlertMessages As String
        Get
            Return m_SettingsVariables.SAlertMessages
        End Get
        Set(ByVal value As String)
            m_SettingsVariables.SAlertMessages = value
            ' The four alert settings are separate free-text values, saved verbatim with no format
            ' imposed by this class.
            SaveSettingToDB("alert_messages", m_SettingsVariables.SAlertMessages, "", Nothing, Nothing)
        End Set
    End Property

    Public Property sAlertPopups As String
        Get
            Return m_SettingsVariables.SAlertPopups
        End Get
        Set(ByVal value As String)
            m_SettingsVariables.SAlertPopups = value
            SaveSettingToDB("alert_popups", m_SettingsVariables.SAlertPopups, "", Nothing, Nothing)
        End Set
    End Property

    Public Property sAlertEmail As String
        Get
            Return m_SettingsVariables.SAlertEmail
        End Get
        Set(ByVal value As String)
            m_SettingsVariables.SAlertEmail = value
            ' Held as text, not as a validated address, so any string is accepted.
            SaveSettingToDB("alert_email", m_SettingsVariables.SAlertEmail, "", Nothing, Nothing)
        End Set
    End Property

    Public Property sAlertTextMessage As String
        Get
            Return m_SettingsVariables.SAlertTextMessage
        End Get
        Set(ByVal value As String)
            m_SettingsVariables.SAlertTextMessage = value
            SaveSettingToDB("alert_text_message", m_SettingsVariables.SAlertTextMessage, "", Nothing, Nothing)
        End Set
    End Property

    Public Property ShowDeletedRecords As Boolean
        Get
            Return m_SettingsVariables.BShowDeletedRecords
        End Get
        Set(ByVal value As Boolean)
            m_SettingsVariables.BShowDeletedRecords = value
            ' One of several display toggles below; each is a separate Boolean with its own key
            ' and does not change the stored records themselves.
            SaveSettingToDB("show_deleted_records", m_SettingsVariables.BShowDeletedRecords, "", Nothing, Nothing)
        End Set
    End Property

    Public Property ShowExternalFlag As Boolean
        Get
            Return m_SettingsVariables.BShowExternalFlag
        End Get
        Set(ByVal value As Boolean)
            m_SettingsVariables.BShowExternalFlag = value
            SaveSettingToDB("show_external_flag", m_SettingsVariables.BShowExternalFlag, "", Nothing, Nothing)
        End Set
    End Property

    Public Property bShowExternalIDs As Boolean
        Get
            Return m_SettingsVariables.BShowExternalIDs
        End Get
        Set(ByVal value As Boolean)
            m_SettingsVariables.BShowExternalIDs = value
            ' Separate from ShowExternalFlag, so the flag column and the ID display can be
            ' switched independently.
            SaveSettingToDB("show_external_ids", m_SettingsVariables.BShowExternalIDs, "", Nothing, Nothing)
        End Set
    End Property

    Public Property EmployeeNoUnique As Boolean
        Get
            Return m_SettingsVariables.BEmployeeNoUnique
        End Get
        Set(ByVal value As Boolean)
            m_SettingsVariables.BEmployeeNoUnique = value
            ' The saved key is employee_no_uniqueness, not a copy of the property name, which
            ' matters when looking the value up in the database.
            SaveSettingToDB("employee_no_uniqueness", m_SettingsVariables.BEmployeeNoUnique, "", Nothing, Nothing)
        End Set
    End Property

    Public Property MaxLogAge As Integer
        Get
            Return m_SettingsVariables.IMaxLogAge
        End Get
        Set(ByVal value As Integer)
            m_SettingsVariables.IMaxLogAge = value
            ' Age, size and purge interval are three independent integers; this code relates none
            ' of them and applies no units or bounds.
            SaveSettingToDB("max_log_age", m_SettingsVariables.IMaxLogAge, "", Nothing, Nothing)
        End Set
    End Property

    Public Property MaxLogSize As Integer
        Get
            Return m_SettingsVariables.IMaxLogSize
        End Get
        Set(ByVal value As Integer)
            m_SettingsVariables.IMaxLogSize = value
            SaveSettingToDB("max_log_size", m_SettingsVariables.IMaxLogSize, "", Nothing, Nothing)
        End Set
    End Property

    Public Property LogPurgeMinutes As Integer
        Get
            Return m_SettingsVariables.ILogPurgeMinutes
        End Get
        Set(ByVal value As Integer)
            m_SettingsVariables.ILogPurgeMinutes = value
            SaveSettingToDB("log_purge_minutes", m_SettingsVariables.ILogPurgeMinutes, "", Nothing, Nothing)
        End Set
    End Property

    Public Property AllowGUIDSwitching As Boolean
        Get
            Return m_SettingsVariables.BAllowGUIDSwitching
        End Get
        Set(ByVal value As Boolean)
            m_SettingsVariables.BAllowGUIDSwitching = value
            ' Saved as a plain flag; nothing here acts on existing records when it changes.
            SaveSettingToDB("allow_guid_switching", m_SettingsVariables.BAllowGUIDSwitching, "", Nothing, Nothing)
        End Set
    End Property

    Public Property ShowBadgeTypesCRUD As Boolean
        Get
            Return m_SettingsVariables.BShowBadgeTypesCRUD
        End Get
        Set(ByVal value As Boolean)
            m_SettingsVariables.BShowBadgeTypesCRUD = value
            SaveSettingToDB("show_badge_types_crud", m_SettingsVariables.BShowBadgeTypesCRUD, "", Nothing, Nothing)
        End Set
    End Property

    Public Property ShowBDF1 As Boolean
        Get
            Return m_SettingsVariables.BShowBDF1
        End Get
        Set(ByVal value As Boolean)
            m_SettingsVariables.BShowBDF1 = value
            ' These visibility flags use fields distinct from the NCBDFWithType definitions, so
            ' hiding a field leaves its definition untouched.
            SaveSettingToDB("show_bdf1", m_SettingsVariables.BShowBDF1, "", Nothing, Nothing)
        End Set
    End Property

    Public Property ShowBDF2 As Boolean
        Get
            Return m_SettingsVariables.BShowBDF2
        End Get
        Set(ByVal value As Boolean)
            m_SettingsVariables.BShowBDF2 = value
            SaveSettingToDB("show_bdf2", m_SettingsVariables.BShowBDF2, "", Nothing, Nothing)
        End Set
    End Property

    Public Property ShowBDF3 As Boolean
        Get
            Return m_SettingsVariables.BShowBDF3
        End Get
        Set(ByVal value As Boolean)
            m_SettingsVariables.BShowBDF3 = value
            SaveSettingToDB("show_bdf3", m_SettingsVariables.BShowBDF3, "", Nothing, Nothing)
        End Set
    End Property

    Public Property ShowBadgeNumbersInOccupancyAndMuster As Boolean
        Get
            Return m_SettingsVariables.ShowBadgeNumbersInOccupancyAndMuster
        End Get
        Set(ByVal value As Boolean)
            m_SettingsVariables.ShowBadgeNumbersInOccupancyAndMuster = value
            ' Saved under a key that spells out the full property name in lower case with
            ' underscores.
            SaveSettingToDB("show_badge_numbers_in_occupancy_and_muster", m_SettingsVariables.ShowBadgeNumbersInOccupancyAndMuster, "", Nothing, Nothing)
        End Set
    End Property

    Public Property SmtpServer As String
        Get
            Return m_SettingsVariables.SSMTPServer
        End Get
        Set(ByVal value As String)
            m_SettingsVariables.SSMTPServer = value
            ' SMTP values are stored one property at a time, each with its own save call, so
            ' updating several settings means several separate writes.
            SaveSettingToDB("smtp_server", m_SettingsVariables.SSMTPServer, "", Nothing, Nothing)
        End Set
    End Property

    Public Property SmtpAccountName As String
        Get
            Return m_SettingsVariables.SSMTPAccountName
        End Get
        Set(ByVal value As String)
            m_SettingsVariables.SSMTPAccountName = value
            SaveSettingToDB("smtp_account_name", m_SettingsVariables.SSMTPAccountName, "", Nothing, Nothing)
        End Set
    End Property

    Public Property SmtpPassword As String
        Get
            Return m_SettingsVariables.SSMTPPassword
        End Get
        Set(ByVal value As String)
            m_SettingsVariables.SSMTPPassword = value
            ' The password is passed to SaveSettingToDB exactly as received; this property applies
            ' no transformation of its own.
            SaveSettingToDB("smtp_password", m_SettingsVariables.SSMTPPassword, "", Nothing, Nothing)
        End Set
    End Property

    Public Property SmtpPort As String
        Get
            Return m_SettingsVariables.SSMTPPort
        End Get
        Set(ByVal value As String)
            m_SettingsVariables.SSMTPPort = value
            ' Kept as text rather than Integer, so the setter accepts any string, including an
            ' empty one or a non-numeric value.
            SaveSettingToDB("smtp_port", m_SettingsVariables.SSMTPPort, "", Nothing, Nothing)
        End Set
    End Property


    Public Property SmtpFrom As String
        Get
            Return m_SettingsVariables.SSMTPFrom
        End Get
        Set(ByVal value As String)
            m_SettingsVariables.SSMTPFrom = value
            SaveSettingToDB("smtp_from", m_SettingsVariables.SSMTPFrom, "", Nothing, Nothing)
        End Set
    End Property

    Public Property SmtpTestEmailRecipient As String
        Get
            ' The property name and the field behind it differ; the backing field and the key both
            ' use the admin email address naming.
            Return m_SettingsVariables.SSMTPAdminEmailAddress
        End Get
        Set(ByVal value As String)
            m_SettingsVariables.SSMTPAdminEmailAddress = value
            ' Look for the smtp_admin_email_address key, not one named after the test recipient,
            ' when tracing this value.
            SaveSettingToDB("smtp_admin_email_address", m_SettingsVariables.SSMTPAdminEmailAddress, "", Nothing, Nothing)
        End Set
    End Property

    Public Property SmtpAuthenticationMethod As Integer
        Get
            Return m_SettingsVariables.ISMTPAuthenticationMethod
        End Get
        Set(ByVal value As Integer)
            m_SettingsVariables.ISMTPAuthenticationMethod = value
            ' Stored as a raw Integer with no enum conversion here, so any Integer is accepted and
            ' saved.
            SaveSettingToDB("smtp_authentication_method", m_SettingsVariables.ISMTPAuthenticationMethod, "", Nothing, Nothing)
        End Set
    End Property
    Public Property SmtpAuthenticationOption As Integer
        Get
            Return m_SettingsVariables.ISMTPAuthenticationOption
        End Get
        Set(ByVal value As Integer)
            m_SettingsVariables.ISMTPAuthenticationOption = value
            ' Kept separate from the authentication method, so this code does not check that the
            ' two codes go together.
            SaveSettingToDB("smtp_authentication_option", m_SettingsVariables.ISMTPAuthenticationOption, "", Nothing, Nothing)
        End Set
    End Property
    Public Property SmtpSslStartupMode As Integer
        Get
            Return m_SettingsVariables.ISMTPSslStartupMode
        End Get
        Set(ByVal value As Integer)
            m_SettingsVariables.ISMTPSslStartupMode = value
            ' Like the other SMTP codes, the Integer is saved unchecked under its own key.
            SaveSettingToDB("smtp_ssl_startup_mode", m_SettingsVariables.ISMTPSslStartupMode, "", Nothing, Nothing)
        End Set
    End Property
    Public Property SmtpSecurityProtocol As Integer
        Get
            Return m_SettingsVariables.ISMTPSecurityProtocol
        End Get
        Set(ByVal value As Integer)
            m_SettingsVariables.ISMTPSecurityProtocol = value
            ' Last of the four SMTP integer codes; each is read and written independently of the
            ' others.
            SaveSettingToDB("smtp_security_protocol", m_SettingsVariables.ISMTPSecurityProtocol, "", Nothing, Nothing)
        End Set
    End Property
End Class
