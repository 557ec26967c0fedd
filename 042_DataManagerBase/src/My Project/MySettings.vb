' Exposes the application-scoped integer activity_sending_limit through My.Settings, read from
' configuration with 100 as its declared default.
Namespace My

    Friend Class MySettings
        Inherits System.Configuration.ApplicationSettingsBase
        <System.Configuration.ApplicationScopedSetting(), System.Configuration.DefaultSettingValue("100")>
        Public ReadOnly Property activity_sending_limit As Integer
            Get
                Return CInt(Me("activity_sending_limit"))
            End Get
        End Property
    End Class

    <HideModuleName()> Friend Module MySettingsProperty
        Friend ReadOnly Property Settings As New MySettings
    End Module

End Namespace
