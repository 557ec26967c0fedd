' Two user-scoped string settings are read and written through ApplicationSettingsBase under their
' own names, and the module exposes one shared instance of the class as My.Settings.
Namespace My

    ' The API session tokens the data manager keeps between logins (user-scoped, as it writes them).
    Friend Class MySettings
        Inherits System.Configuration.ApplicationSettingsBase
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("")>
        Public Property HRAPIToken As String
            Get
                ' The key string must match the property name, because ApplicationSettingsBase
                ' looks settings up by property name. A changed value reaches the user's config
                ' only after Save is called.
                Return CStr(Me("HRAPIToken"))
            End Get
            Set(value As String)
                Me("HRAPIToken") = value
            End Set
        End Property
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("")>
        Public Property MSAPIToken As String
            Get
                Return CStr(Me("MSAPIToken"))
            End Get
            Set(value As String)
                Me("MSAPIToken") = value
            End Set
        End Property
    End Class

    <HideModuleName()> Friend Module MySettingsProperty
        Friend ReadOnly Property Settings As New MySettings
    End Module

End Namespace
