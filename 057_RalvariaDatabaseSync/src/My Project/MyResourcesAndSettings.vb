' An empty settings class and a resource module that reads the blank_face picture from this
' assembly's embedded resources.
Namespace My

    Friend Class MySettings
        Inherits System.Configuration.ApplicationSettingsBase
    End Class

    <HideModuleName()> Friend Module MySettingsProperty
        Friend ReadOnly Property Settings As New MySettings
    End Module

End Namespace

Namespace My.Resources

    <HideModuleName()> Friend Module Resources
        Private ReadOnly m_rm As New System.Resources.ResourceManager("Ralvaria.DatabaseSync.Resources", GetType(Resources).Assembly)

        Friend ReadOnly Property blank_face As System.Drawing.Bitmap
            Get
                ' GetObject returns Nothing when no resource has this name.
                Return m_rm.GetObject("blank_face")
            End Get
        End Property
    End Module

End Namespace
