' Draws a settable image over the normal button face, scaled uniformly to the largest size that
' fits inside the client area shrunk by AutoScaleBorder on every side, and centred there. Both
' property setters invalidate the control, so the next OnPaint picks up the new image or border.
Namespace Controls
    ''' <summary>A button whose image is scaled to fill it, keeping its shape, AutoScaleBorder pixels in from each edge.</summary>
    Public Class AutoScaleButton
        Inherits Button

        Private m_img As Image = Nothing
        Private m_iAutoScaleBorder As Integer = 0

        Public Property AutoScaleBorder As Integer
            Get
                Return m_iAutoScaleBorder
            End Get
            Set(value As Integer)
                m_iAutoScaleBorder = value : Invalidate()
            End Set
        End Property

        Public Shadows Property Image As Image
            Get
                Return m_img
            End Get
            Set(value As Image)
                m_img = value : Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            ' The base paint runs first so the image is drawn on top of the face and text.
            MyBase.OnPaint(e)
            If m_img Is Nothing Then Exit Sub
            Dim rc As Rectangle = ClientRectangle
            rc.Inflate(-m_iAutoScaleBorder, -m_iAutoScaleBorder)
            ' A border of half the width or height or more leaves no room, so nothing is drawn.
            If rc.Width <= 0 OrElse rc.Height <= 0 Then Exit Sub
            ' VB "/" divides as floating point, so the smaller ratio fits both sides. For example,
            ' a 100x60 client with border 5 gives rc 90x50, and a 30x20 image gives min(3, 2.5) =
            ' 2.5, so it is drawn at 75x50.
            Dim dScale As Double = Math.Min(rc.Width / m_img.Width, rc.Height / m_img.Height)
            Dim iW As Integer = CInt(m_img.Width * dScale), iH As Integer = CInt(m_img.Height * dScale)
            e.Graphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            ' "\" divides as integers when centring; in the example x = 5 + 15\2 = 12 and y = 5.
            e.Graphics.DrawImage(m_img, rc.Left + (rc.Width - iW) \ 2, rc.Top + (rc.Height - iH) \ 2, iW, iH)
        End Sub
    End Class
End Namespace
