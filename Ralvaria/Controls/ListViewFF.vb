Namespace Controls.ListViewX
    ''' <summary>A flicker-free ListView: painted through a double buffer.</summary>
    Public Class ListViewFF
        Inherits ListView

        Public Sub New()
            SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint, True)
        End Sub
    End Class
End Namespace
