' Stands in for DockPanelSuite (WeifenLuo.WinFormsUI.Docking) and its VS2015 theme package, which is not served and
' without which the served DockPanelSuite cannot show a DockPanel: the members the parts use.
Namespace Global.WeifenLuo.WinFormsUI.Docking

    Public Enum DocumentStyle
        DockingMdi
        DockingSdi
    End Enum

    ''' <summary>A theme: the colours a DockPanel paints with.</summary>
    Public MustInherit Class ThemeBase
        Inherits ComponentModel.Component
        Public MustOverride ReadOnly Property BackColor As Color
    End Class

    Public Class VS2015LightTheme
        Inherits ThemeBase
        Public Overrides ReadOnly Property BackColor As Color
            Get
                Return Color.FromArgb(238, 238, 242)
            End Get
        End Property
    End Class

    ''' <summary>The area that holds docked content; it paints DockBackColor, or else its theme's colour.</summary>
    Public Class DockPanel
        Inherits Panel

        Private m_cDockBackColor As Color = Color.Empty
        Private m_oTheme As ThemeBase = Nothing

        Public Property DocumentStyle As DocumentStyle = DocumentStyle.DockingMdi
        Public Property ShowAutoHideContentOnHover As Boolean = True

        Public Property DockBackColor As Color
            Get
                Return If(m_cDockBackColor.IsEmpty AndAlso m_oTheme IsNot Nothing, m_oTheme.BackColor, m_cDockBackColor)
            End Get
            Set(value As Color)
                m_cDockBackColor = value
                BackColor = DockBackColor
            End Set
        End Property

        Public Property Theme As ThemeBase
            Get
                Return m_oTheme
            End Get
            Set(value As ThemeBase)
                m_oTheme = value
                If Not DockBackColor.IsEmpty Then BackColor = DockBackColor
            End Set
        End Property
    End Class
End Namespace
