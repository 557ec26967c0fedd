' Exposes the tool's user settings and its embedded images and icons through the My namespace. One
' shared MySettings instance reads and writes values by name, and one ResourceManager serves every
' image and icon property by resource key.
Namespace My

    Friend Class MySettings
        Inherits System.Configuration.ApplicationSettingsBase

        ' The most rows the event log list keeps.
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("500")>
        Public Property MaxListViewItems As Integer
            Get
                ' The string key must match the property name, because ApplicationSettingsBase
                ' looks settings up by property name and throws for an unknown one.
                Return CInt(Me("MaxListViewItems"))
            End Get
            Set(value As Integer)
                Me("MaxListViewItems") = value
            End Set
        End Property
    End Class

    <HideModuleName()> Friend Module MySettingsProperty
        ''' <summary>
        ''' The initializer creates a single MySettings that every caller shares, so a value set
        ''' through one reference is seen by all of them.
        ''' </summary>
        Friend ReadOnly Property Settings As New MySettings
    End Module

End Namespace

Namespace My.Resources

    <HideModuleName()> Friend Module Resources
        ''' <summary>
        ''' The base name must match the embedded resource name in this assembly. The manager is
        ''' created once and reused by every property below.
        ''' </summary>
        Private ReadOnly m_rm As New System.Resources.ResourceManager("XPressEntryDatabaseTool.Resources", GetType(Resources).Assembly)

        Friend ReadOnly Property tick As System.Drawing.Bitmap
            Get
                ' GetObject returns Object, which is converted implicitly to Bitmap here. A key
                ' that is not in the resources yields Nothing.
                Return m_rm.GetObject("tick")
            End Get
        End Property
        Friend ReadOnly Property waiting_approval As System.Drawing.Bitmap
            Get
                Return m_rm.GetObject("waiting_approval")
            End Get
        End Property
        Friend ReadOnly Property cancel As System.Drawing.Bitmap
            Get
                Return m_rm.GetObject("cancel")
            End Get
        End Property
        Friend ReadOnly Property lock As System.Drawing.Bitmap
            Get
                Return m_rm.GetObject("lock")
            End Get
        End Property
        Friend ReadOnly Property unlock_dark As System.Drawing.Bitmap
            Get
                Return m_rm.GetObject("unlock_dark")
            End Get
        End Property
        ''' <summary>
        ''' The three Progress icons are the green, yellow and red form icons that SetFormIcon
        ''' chooses between.
        ''' </summary>
        Friend ReadOnly Property ProgressSuccess As System.Drawing.Icon
            Get
                Return m_rm.GetObject("ProgressSuccess")
            End Get
        End Property
        Friend ReadOnly Property ProgressWarn As System.Drawing.Icon
            Get
                Return m_rm.GetObject("ProgressWarn")
            End Get
        End Property
        Friend ReadOnly Property ProgressError As System.Drawing.Icon
            Get
                Return m_rm.GetObject("ProgressError")
            End Get
        End Property
    End Module

End Namespace
