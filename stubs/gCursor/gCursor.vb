' Stands in for the gCursor library (gCursorLib: a component that describes a drag cursor made of text and an image):
' the settings the parts give it.
Namespace Global.gCursorLib

    ''' <summary>A drop shadow for the cursor's text.</summary>
    Public Class TextShadower
        Public Property Alignment As ContentAlignment = ContentAlignment.MiddleCenter
        Public Property Blur As Single
        Public Property Font As Font = Control.DefaultFont
        Public Property Offset As PointF
        Public Property Padding As Padding
        Public Property ShadowColor As Color = Color.Black
        Public Property ShadowTransp As Integer
        Public Property Text As String = ""
        Public Property TextColor As Color = Color.Black
    End Class

    ''' <summary>
    ''' These properties here only store what they are given and build no cursor image, whereas the
    ''' library's gCursor composes its drag cursor from the text and image settings.
    ''' </summary>
    Public Class gCursor
        Inherits ComponentModel.Component

        Public Enum eEffect
            No
        End Enum
        Public Enum eScrolling
            No
        End Enum
        Public Enum eTextAutoFit
            Height
        End Enum
        Public Enum eTextFade
            Solid
        End Enum
        Public Enum eType
            Both
        End Enum

        Public Sub New(ByVal container As ComponentModel.IContainer)
            container.Add(Me)
        End Sub

        Public Property gBlackBitBack As Boolean
        Public Property gBoxShadow As Boolean
        Public Property gCursorImage As Bitmap
        Public Property gEffect As eEffect
        Public Property gFont As Font = Control.DefaultFont
        Public Property gHotSpot As ContentAlignment
        Public Property gIBTransp As Integer
        Public Property gImage As Bitmap
        Public Property gImageBorderColor As Color
        Public Property gImageBox As Size
        Public Property gImageBoxColor As Color
        Public Property gITransp As Integer
        Public Property gScrolling As eScrolling
        Public Property gShowImageBox As Boolean
        Public Property gShowTextBox As Boolean
        Public Property gTBTransp As Integer
        Public Property gText As String = ""
        Public Property gTextAlignment As ContentAlignment
        Public Property gTextAutoFit As eTextAutoFit
        Public Property gTextBorderColor As Color
        Public Property gTextBox As Size
        Public Property gTextBoxColor As Color
        Public Property gTextColor As Color
        Public Property gTextFade As eTextFade
        Public Property gTextMultiline As Boolean
        Public Property gTextShadow As Boolean
        Public Property gTextShadowColor As Color
        Public Property gTextShadower As TextShadower
        Public Property gTTransp As Integer
        Public Property gType As eType
    End Class
End Namespace
