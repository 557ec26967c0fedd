' Paints a panel's background as one outline with optionally rounded corners, filled with a linear
' gradient from BackColor to BackColor2 and optionally stroked with a border. Every property
' setter invalidates, and the styles set in the constructor send all painting through user code,
' double buffered and repainted whole on resize. OnPaintBackground insets the rectangle by half
' the border width and asks GetOutline for the path, which depends on Curvature and CurveMode. It
' then fills and strokes that same path, so the border follows the gradient's edge exactly.
Imports System.Drawing.Drawing2D

Namespace Controls
    ''' <summary>Which corners of a CustomPanel are rounded (bits: 1 top left, 2 top right, 4 bottom left, 8 bottom right).</summary>
    Public Enum CornerCurveMode
        None = 0
        ''' <summary>
        ''' 15 = 1 + 2 + 4 + 8, every corner bit set.
        ''' </summary>
        All = 15
        ''' <summary>
        ''' 5 = 1 + 4 (top left and bottom left); Both_Right is 10 = 2 + 8.
        ''' </summary>
        Both_Left = 5
        Both_Right = 10
        ''' <summary>
        ''' 9 = 1 + 8.
        ''' </summary>
        TopLeftAndBottomRight = 9
    End Enum

    ''' <summary>
    ''' Each value equals its Drawing2D counterpart, so the cast in OnPaintBackground keeps its
    ''' meaning.
    ''' </summary>
    Public Enum LinearGradientMode
        Horizontal = Drawing2D.LinearGradientMode.Horizontal
        Vertical = Drawing2D.LinearGradientMode.Vertical
    End Enum

    ''' <summary>A panel drawn with rounded corners, a two-colour gradient and a border.</summary>
    Public Class CustomPanel
        Inherits Panel

        Private m_cBackColor2 As Color = Color.White
        Private m_cBorderColor As Color = Color.Black
        Private m_iBorderWidth As Integer = 1
        Private m_iCurvature As Integer = 0
        Private m_eCurveMode As CornerCurveMode = CornerCurveMode.All
        Private m_eGradientMode As LinearGradientMode = LinearGradientMode.Vertical
        Private m_eBorderStyle As BorderStyle = BorderStyle.FixedSingle

        Public Sub New()
            ' ResizeRedraw repaints the whole panel on resize, so the gradient and the corners are
            ' rebuilt for the new size instead of only the exposed strip.
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        End Sub

        Public Property BackColor2 As Color
            Get
                Return m_cBackColor2
            End Get
            Set(value As Color)
                m_cBackColor2 = value : Invalidate()
            End Set
        End Property

        Public Property BorderColor As Color
            Get
                Return m_cBorderColor
            End Get
            Set(value As Color)
                m_cBorderColor = value : Invalidate()
            End Set
        End Property

        Public Property BorderWidth As Integer
            Get
                Return m_iBorderWidth
            End Get
            Set(value As Integer)
                m_iBorderWidth = value : Invalidate()
            End Set
        End Property

        Public Property Curvature As Integer
            Get
                Return m_iCurvature
            End Get
            Set(value As Integer)
                m_iCurvature = value : Invalidate()
            End Set
        End Property

        Public Property CurveMode As CornerCurveMode
            Get
                Return m_eCurveMode
            End Get
            Set(value As CornerCurveMode)
                m_eCurveMode = value : Invalidate()
            End Set
        End Property

        Public Property GradientMode As LinearGradientMode
            Get
                Return m_eGradientMode
            End Get
            Set(value As LinearGradientMode)
                m_eGradientMode = value : Invalidate()
            End Set
        End Property

        ''' <summary>None draws no border; any other style draws the BorderWidth border along the curved outline.</summary>
        Public Shadows Property BorderStyle As BorderStyle
            Get
                Return m_eBorderStyle
            End Get
            Set(value As BorderStyle)
                m_eBorderStyle = value : Invalidate()
            End Set
        End Property

        Private Function GetOutline(ByVal rc As RectangleF) As GraphicsPath
            Dim path As New GraphicsPath()
            ' d is the arc's diameter, twice Curvature, clamped to the shorter side so two arcs
            ' never overlap. For example, Curvature 10 on a 100x30 rectangle gives 20, and
            ' Curvature 40 gives min(80, 30) = 30.
            Dim d As Single = Math.Min(m_iCurvature * 2, Math.Min(rc.Width, rc.Height))
            ' A corner is rounded only when its CurveMode bit is set and d is positive, so
            ' Curvature 0 squares every corner.
            Dim Corner = Function(iBit As Integer) d > 0 AndAlso (m_eCurveMode And iBit) <> 0
            ' Corners are added clockwise from top left. A zero-length line puts a square corner's
            ' exact point into the figure, so the straight edges join it.
            If Corner(1) Then path.AddArc(rc.X, rc.Y, d, d, 180, 90) Else path.AddLine(rc.X, rc.Y, rc.X, rc.Y)
            If Corner(2) Then path.AddArc(rc.Right - d, rc.Y, d, d, 270, 90) Else path.AddLine(rc.Right, rc.Y, rc.Right, rc.Y)
            If Corner(8) Then path.AddArc(rc.Right - d, rc.Bottom - d, d, d, 0, 90) Else path.AddLine(rc.Right, rc.Bottom, rc.Right, rc.Bottom)
            If Corner(4) Then path.AddArc(rc.X, rc.Bottom - d, d, d, 90, 90) Else path.AddLine(rc.X, rc.Bottom, rc.X, rc.Bottom)
            path.CloseFigure()
            Return path
        End Function

        Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
            If Width <= 0 OrElse Height <= 0 Then Exit Sub
            ' Clearing to the parent's colour makes the area outside the rounded corners match
            ' what lies behind the panel.
            If Parent IsNot Nothing Then e.Graphics.Clear(Parent.BackColor)
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            ' A pen strokes centred on the path, so insetting by half its width keeps the whole
            ' border inside the control. With no border the outline uses the full size.
            Dim fHalf As Single = If(m_eBorderStyle = BorderStyle.None, 0, m_iBorderWidth / 2.0F)
            ' For example, a 100x50 panel with BorderWidth 4 gives fHalf 2 and a rectangle at (2,
            ' 2) sized 95x45.
            Dim rc As New RectangleF(fHalf, fHalf, Width - 1 - fHalf * 2, Height - 1 - fHalf * 2)
            Using path As GraphicsPath = GetOutline(rc)
                ' The brush spans the whole control, not the outline, so the colours run edge to
                ' edge whatever the inset.
                Using br As New Drawing2D.LinearGradientBrush(New RectangleF(0, 0, Width, Height), BackColor, m_cBackColor2, CType(m_eGradientMode, Drawing2D.LinearGradientMode))
                    e.Graphics.FillPath(br, path)
                End Using
                ' BorderStyle None or a BorderWidth of 0 or less fills the panel without a border.
                If m_eBorderStyle <> BorderStyle.None AndAlso m_iBorderWidth > 0 Then
                    Using pen As New Pen(m_cBorderColor, m_iBorderWidth)
                        e.Graphics.DrawPath(pen, path)
                    End Using
                End If
            End Using
        End Sub
    End Class
End Namespace
