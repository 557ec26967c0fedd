Imports System.Globalization
Imports System.Resources

Namespace Forms
    ''' <summary>Base form: mirrors itself for right-to-left cultures and reads the shipped language strings.</summary>
    Public Class frmRTLBase
        Inherits Form

        Private Shared ReadOnly m_oResources As New ResourceManager("Ralvaria.Forms.Strings", GetType(frmRTLBase).Assembly)

        ''' <summary>The text for sKey in the current UI culture, "" when no language file holds it.</summary>
        Public Shared Function GetLocalizedResource(ByVal sKey As String) As String
            If String.IsNullOrEmpty(sKey) Then Return ""
            Return If(m_oResources.GetString(sKey, CultureInfo.CurrentUICulture), "")
        End Function

        ''' <summary>When the current UI culture reads right to left, sets RightToLeft and mirrors the layout.</summary>
        Public Sub ApplyRTL()
            If Not CultureInfo.CurrentUICulture.TextInfo.IsRightToLeft OrElse RightToLeft = RightToLeft.Yes Then Exit Sub
            SuspendLayout()
            RightToLeft = RightToLeft.Yes
            MirrorControls(Me)
            ResumeLayout()
        End Sub

        ''' <summary>Moves each child to its mirror place and swaps its left/right dock and anchor. Only containers are
        ''' entered, and panels that place their own children are left to do so.</summary>
        Private Shared Sub MirrorControls(ByVal oParent As Control)
            Dim bPlaced As Boolean = Not (TypeOf oParent Is FlowLayoutPanel OrElse TypeOf oParent Is TableLayoutPanel OrElse TypeOf oParent Is TabControl OrElse TypeOf oParent Is SplitContainer)
            For Each c As Control In oParent.Controls
                If bPlaced Then
                    Select Case c.Dock
                        Case DockStyle.Left : c.Dock = DockStyle.Right
                        Case DockStyle.Right : c.Dock = DockStyle.Left
                        Case DockStyle.None
                            c.Left = oParent.ClientSize.Width - c.Right
                            Dim iSides As AnchorStyles = c.Anchor And (AnchorStyles.Left Or AnchorStyles.Right)
                            If iSides = AnchorStyles.Left OrElse iSides = AnchorStyles.Right Then c.Anchor = c.Anchor Xor (AnchorStyles.Left Or AnchorStyles.Right)
                    End Select
                End If
                If TypeOf c Is Panel OrElse TypeOf c Is GroupBox OrElse TypeOf c Is TabControl OrElse TypeOf c Is SplitContainer OrElse TypeOf c Is UserControl Then MirrorControls(c)
            Next
        End Sub
    End Class
End Namespace
