' Typed access to the application settings and embedded resources: MySettings reads and writes
' each value by name through ApplicationSettingsBase, and the Resources module asks one
' ResourceManager for an image by name on each property read.
Namespace My

    Friend Class MySettings
        Inherits System.Configuration.ApplicationSettingsBase

        ''' <summary>
        ''' User-scoped, so it can be changed and saved at run time; it reads False until set.
        ''' </summary>
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("False")>
        Public Property SettingsUpdated As Boolean
            Get
                Return CBool(Me("SettingsUpdated"))
            End Get
            Set(value As Boolean)
                Me("SettingsUpdated") = value
            End Set
        End Property

        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("")>
        Public Property SelectedAppCulture As String
            Get
                Return CStr(Me("SelectedAppCulture"))
            End Get
            Set(value As String)
                Me("SelectedAppCulture") = value
            End Set
        End Property

        ''' <summary>
        ''' Application-scoped, so read-only at run time; 1000 unless the configuration file sets
        ''' it.
        ''' </summary>
        <System.Configuration.ApplicationScopedSetting(), System.Configuration.DefaultSettingValue("1000")>
        Public ReadOnly Property DatabaseSyncRecordCount As Integer
            Get
                Return CInt(Me("DatabaseSyncRecordCount"))
            End Get
        End Property
    End Class

    <HideModuleName()> Friend Module MySettingsProperty
        ''' <summary>
        ''' One shared MySettings instance, reached as My.Settings.
        ''' </summary>
        Friend ReadOnly Property Settings As New MySettings
    End Module

End Namespace

Namespace My.Resources

    <HideModuleName()> Friend Module Resources
        ''' <summary>
        ''' Created once; each property below asks it by name and casts the result to Icon or
        ''' Bitmap.
        ''' </summary>
        Private ReadOnly m_rm As New System.Resources.ResourceManager("XPressEntryServicesHost.Resources", GetType(Resources).Assembly)

        Friend ReadOnly Property FAVICON As System.Drawing.Icon
            Get
                Return m_rm.GetObject("FAVICON")
            End Get
        End Property

        Friend ReadOnly Property blank_face As System.Drawing.Bitmap
            Get
                Return m_rm.GetObject("blank_face")
            End Get
        End Property

        Friend ReadOnly Property small_blank_face As System.Drawing.Bitmap
            Get
                Return m_rm.GetObject("small_blank_face")
            End Get
        End Property
    End Module

End Namespace
