' The service's user settings (My.Settings): the one setting its code reads, with its plain default.
Namespace My

    Friend Class MySettings
        Inherits System.Configuration.ApplicationSettingsBase

        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("False")>
        Public Property SettingsUpdated As Boolean
            Get
                Return CBool(Me("SettingsUpdated"))
            End Get
            Set(value As Boolean)
                Me("SettingsUpdated") = value
            End Set
        End Property
    End Class

    <HideModuleName()> Friend Module MySettingsProperty
        Friend ReadOnly Property Settings As New MySettings
    End Module

End Namespace
