Namespace Global.XPressEntryForms

    ''' <summary>The one image list the client screens' tiles (muster, occupancy) share, sized by the TileImageSize setting.</summary>
    Public Class cSharedClientHelpers
        Public Shared Property SharedClientImageList As ImageList

        Public Shared Sub SetupSharedClientImageList(ByVal settings As XPressEntry.cSettingsVariables)
            Dim sz As Size = settings.TileImageSize
            If sz.Width < 1 OrElse sz.Height < 1 Then sz = New Size(48, 48)
            SharedClientImageList = New ImageList With {.ImageSize = sz, .ColorDepth = ColorDepth.Depth32Bit}
        End Sub

        Public Shared Sub DisposeSharedClientImageList()
            If SharedClientImageList IsNot Nothing Then SharedClientImageList.Dispose()
            SharedClientImageList = Nothing
        End Sub
    End Class
End Namespace
