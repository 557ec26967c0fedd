' The program's user settings (My.Settings): each setting its code reads, with its plain default.
Namespace My

    ''' <summary>
    ''' Each property reads and writes through the ApplicationSettingsBase indexer, using a string
    ''' key that must equal the property name. The base class builds its list of settings from these
    ''' attributed properties, so a key with no matching property fails at run time, not at compile
    ''' time. Every property here is user-scoped, which is why the setters can be used while the
    ''' program runs.
    ''' </summary>
    Friend Class MySettings
        Inherits System.Configuration.ApplicationSettingsBase

        ''' <summary>
        ''' DefaultSettingValue holds text, not a typed value. The base class converts that text to
        ''' the property's type when no stored value exists, so "localhost" is returned unchanged
        ''' for this String property.
        ''' </summary>
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("localhost")>
        Public Property SynchronizerMachineName As String
            Get
                ' The indexer returns Object, and Visual Basic converts it to the String return
                ' type here. Each getter below does the same for its own declared type.
                Return Me("SynchronizerMachineName")
            End Get
            Set(value As String)
                ' Assigning through the indexer only changes the in-memory value. It is written to
                ' the user's settings store when Save is called on this instance, and it is lost
                ' if the process ends before then.
                Me("SynchronizerMachineName") = value
            End Set
        End Property
        ''' <summary>
        ''' For Integer settings, the default text "0" is converted to the number 0. A default that
        ''' could not be converted would fail when the settings values are loaded, not when the
        ''' class is compiled.
        ''' </summary>
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("0")>
        Public Property SynchronizerMethod As Integer
            Get
                ' Reading returns the stored value when one exists and the converted default
                ' otherwise. A user who has never saved a value gets 0 here.
                Return Me("SynchronizerMethod")
            End Get
            Set(value As Integer)
                Me("SynchronizerMethod") = value
            End Set
        End Property
        ''' <summary>
        ''' The default text "False" is converted to the Boolean False. This setting stays False
        ''' until code assigns it and the settings are saved.
        ''' </summary>
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("False")>
        Public Property ValidateServiceCertificate As Boolean
            Get
                Return Me("ValidateServiceCertificate")
            End Get
            Set(value As Boolean)
                Me("ValidateServiceCertificate") = value
            End Set
        End Property
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("")>
        Public Property ServiceCertificateIdentity As String
            Get
                Return Me("ServiceCertificateIdentity")
            End Get
            Set(value As String)
                Me("ServiceCertificateIdentity") = value
            End Set
        End Property
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("0")>
        Public Property HandheldWizardSetupMethod As Integer
            Get
                Return Me("HandheldWizardSetupMethod")
            End Get
            Set(value As Integer)
                Me("HandheldWizardSetupMethod") = value
            End Set
        End Property
        ''' <summary>
        ''' The value is kept as plain text. Nothing in this class checks that it names a valid
        ''' culture, so any string that is assigned is stored and returned as it is.
        ''' </summary>
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("")>
        Public Property SelectedAppCulture As String
            Get
                Return Me("SelectedAppCulture")
            End Get
            Set(value As String)
                Me("SelectedAppCulture") = value
            End Set
        End Property
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("")>
        Public Property CameraToUse As String
            Get
                Return Me("CameraToUse")
            End Get
            Set(value As String)
                Me("CameraToUse") = value
            End Set
        End Property
        ''' <summary>
        ''' The default here is -1, not 0. Code that reads this setting sees -1 until a value is
        ''' saved.
        ''' </summary>
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("-1")>
        Public Property CameraSettingsToUse As Integer
            Get
                Return Me("CameraSettingsToUse")
            End Get
            Set(value As Integer)
                Me("CameraSettingsToUse") = value
            End Set
        End Property
        ''' <summary>
        ''' This setting and the four UserImportDefault settings below are independent strings. This
        ''' class does not link them or check that they agree with each other.
        ''' </summary>
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("")>
        Public Property UserImportFieldList As String
            Get
                Return Me("UserImportFieldList")
            End Get
            Set(value As String)
                Me("UserImportFieldList") = value
            End Set
        End Property
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("")>
        Public Property UserImportDefaultZone As String
            Get
                Return Me("UserImportDefaultZone")
            End Get
            Set(value As String)
                Me("UserImportDefaultZone") = value
            End Set
        End Property
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("")>
        Public Property UserImportDefaultRole As String
            Get
                Return Me("UserImportDefaultRole")
            End Get
            Set(value As String)
                Me("UserImportDefaultRole") = value
            End Set
        End Property
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("")>
        Public Property UserImportDefaultGroup As String
            Get
                Return Me("UserImportDefaultGroup")
            End Get
            Set(value As String)
                Me("UserImportDefaultGroup") = value
            End Set
        End Property
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("")>
        Public Property UserImportDefaultCompany As String
            Get
                Return Me("UserImportDefaultCompany")
            End Get
            Set(value As String)
                Me("UserImportDefaultCompany") = value
            End Set
        End Property
        ''' <summary>
        ''' This is a plain get and set with no side effect. Assigning True does not save anything
        ''' or raise any signal; it only changes the in-memory value, as every other property does.
        ''' </summary>
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("False")>
        Public Property SettingsUpdated As Boolean
            Get
                Return Me("SettingsUpdated")
            End Get
            Set(value As Boolean)
                Me("SettingsUpdated") = value
            End Set
        End Property
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("0")>
        Public Property SelectedMusteringGroup As Integer
            Get
                Return Me("SelectedMusteringGroup")
            End Get
            Set(value As Integer)
                Me("SelectedMusteringGroup") = value
            End Set
        End Property
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("-1")>
        Public Property SelectedBadgePrinterID As Integer
            Get
                Return Me("SelectedBadgePrinterID")
            End Get
            Set(value As Integer)
                Me("SelectedBadgePrinterID") = value
            End Set
        End Property
        ''' <summary>
        ''' This is the only setting in this class whose default is True. It reads True for a user
        ''' with no stored value and keeps that value until code assigns False and the settings are
        ''' saved.
        ''' </summary>
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("True")>
        Public Property FirstTimeAppRun As Boolean
            Get
                Return Me("FirstTimeAppRun")
            End Get
            Set(value As Boolean)
                Me("FirstTimeAppRun") = value
            End Set
        End Property
        ''' <summary>
        ''' The properties with a leading underscore work the same way. The key string repeats the
        ''' underscore, and the indexer lookup fails if the key and the property name differ.
        ''' </summary>
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("100")>
        Public Property _filter_activity_max_records As Integer
            Get
                Return Me("_filter_activity_max_records")
            End Get
            Set(value As Integer)
                Me("_filter_activity_max_records") = value
            End Set
        End Property
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("100")>
        Public Property _recent_activity_max_records As Integer
            Get
                Return Me("_recent_activity_max_records")
            End Get
            Set(value As Integer)
                Me("_recent_activity_max_records") = value
            End Set
        End Property
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("0")>
        Public Property _recent_activity_time_constant As Integer
            Get
                Return Me("_recent_activity_time_constant")
            End Get
            Set(value As Integer)
                Me("_recent_activity_time_constant") = value
            End Set
        End Property
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("0")>
        Public Property _filter_activity_time_constant As Integer
            Get
                Return Me("_filter_activity_time_constant")
            End Get
            Set(value As Integer)
                Me("_filter_activity_time_constant") = value
            End Set
        End Property
        ''' <summary>
        ''' Top and left default to 0, while width and height below default to 1024 and 768. Nothing
        ''' in this class keeps these values within any screen or range, so any Integer that is
        ''' assigned is stored as given.
        ''' </summary>
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("0")>
        Public Property _frmMainTop As Integer
            Get
                Return Me("_frmMainTop")
            End Get
            Set(value As Integer)
                Me("_frmMainTop") = value
            End Set
        End Property
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("0")>
        Public Property _frmMainLeft As Integer
            Get
                Return Me("_frmMainLeft")
            End Get
            Set(value As Integer)
                Me("_frmMainLeft") = value
            End Set
        End Property
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("1024")>
        Public Property _frmMainWidth As Integer
            Get
                Return Me("_frmMainWidth")
            End Get
            Set(value As Integer)
                Me("_frmMainWidth") = value
            End Set
        End Property
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("768")>
        Public Property _frmMainHeight As Integer
            Get
                Return Me("_frmMainHeight")
            End Get
            Set(value As Integer)
                Me("_frmMainHeight") = value
            End Set
        End Property
        ''' <summary>
        ''' Both splitter distances default to 250. Like the other Integer settings, they are not
        ''' range-checked here.
        ''' </summary>
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("250")>
        Public Property _splitcontainer_1_splitterdistance As Integer
            Get
                Return Me("_splitcontainer_1_splitterdistance")
            End Get
            Set(value As Integer)
                Me("_splitcontainer_1_splitterdistance") = value
            End Set
        End Property
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("250")>
        Public Property _splitcontainer_2_splitterdistance As Integer
            Get
                Return Me("_splitcontainer_2_splitterdistance")
            End Get
            Set(value As Integer)
                Me("_splitcontainer_2_splitterdistance") = value
            End Set
        End Property
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("False")>
        Public Property _display_filtered_activity_images As Boolean
            Get
                Return Me("_display_filtered_activity_images")
            End Get
            Set(value As Boolean)
                Me("_display_filtered_activity_images") = value
            End Set
        End Property
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("False")>
        Public Property _display_recent_activity_images As Boolean
            Get
                Return Me("_display_recent_activity_images")
            End Get
            Set(value As Boolean)
                Me("_display_recent_activity_images") = value
            End Set
        End Property
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("False")>
        Public Property _ZonesDoorsHidden As Boolean
            Get
                Return Me("_ZonesDoorsHidden")
            End Get
            Set(value As Boolean)
                Me("_ZonesDoorsHidden") = value
            End Set
        End Property
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("False")>
        Public Property _ActivityHidden As Boolean
            Get
                Return Me("_ActivityHidden")
            End Get
            Set(value As Boolean)
                Me("_ActivityHidden") = value
            End Set
        End Property
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("False")>
        Public Property _manual_auto_process As Boolean
            Get
                Return Me("_manual_auto_process")
            End Get
            Set(value As Boolean)
                Me("_manual_auto_process") = value
            End Set
        End Property
        ''' <summary>
        ''' This is the last setting, a String with empty default text. Like the others, it is
        ''' stored as a single value, and this class does no parsing of its contents.
        ''' </summary>
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("")>
        Public Property _display_hidden_activity_columns As String
            Get
                Return Me("_display_hidden_activity_columns")
            End Get
            Set(value As String)
                Me("_display_hidden_activity_columns") = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Module members are reachable through the enclosing namespace, so this property is used as
    ''' My.Settings. HideModuleName keeps the module's own name out of IntelliSense lists.
    ''' </summary>
    <HideModuleName()> Friend Module MySettingsProperty
        ''' <summary>
        ''' As New on a ReadOnly auto property creates a single MySettings instance. Every caller
        ''' shares it, so a value set in one place is seen everywhere, and one Save call writes all
        ''' pending user-scoped changes together.
        ''' </summary>
        Friend ReadOnly Property Settings As New MySettings
    End Module

End Namespace
