' Loads the identifier_types bitmap from the assembly's embedded resources through one shared
' ResourceManager.
Namespace My.Resources

    <HideModuleName()> Friend Module Resources
        Private ReadOnly m_rm As New System.Resources.ResourceManager("AeosDataManagerPlugin.Resources", GetType(Resources).Assembly)

        Friend ReadOnly Property identifier_types As System.Drawing.Bitmap
            Get
                ' Returns Nothing when no resource has this name.
                Return m_rm.GetObject("identifier_types")
            End Get
        End Property
    End Module

End Namespace
