''' <summary>
''' Sets and reads the text and back color of WinForms controls, with wrappers that run the work on
''' the form's UI thread through Invoke when the caller is on another thread. Appending puts the
''' newest text first and caps the control at 1000 lines.
''' </summary>
Module modLabelAndTextBoxDelegates
    Public Delegate Sub UpdateLabelColorDelegate(clr As Color, lbl As Control)
    Public Delegate Sub UpdateLabelTextDelegate(ByVal sText As String, ByVal lbl As Control, ByVal bAppend As Boolean)
    Public Delegate Function GetDisplayLabelTextDelegate(lbl As Control) As String

    ''' <summary>
    ''' After a prepend, CRLF pairs are counted. Above 1000 of them, the text is cut at the 1000th
    ''' CR, which keeps the newest 1000 lines and drops the oldest.
    ''' </summary>
    Public Sub UpdateLabelText(ByVal sText As String, lbl As Control, ByVal bappend As Boolean)
        If bappend Then
            lbl.Text = sText & vbCrLf & lbl.Text
            Dim brickWallPattern As String = vbCrLf
            Dim myRegex As New System.Text.RegularExpressions.Regex(brickWallPattern)
            Dim numLines As Integer = myRegex.Matches(lbl.Text).Count
            If numLines > 1000 Then
                lbl.Text = lbl.Text.Substring(0, GetNthIndex(lbl.Text, CChar(vbCr), 1000))
            End If
        Else
            lbl.Text = sText
        End If
        lbl.Update()
    End Sub
    ''' <summary>
    ''' Returns the zero-based position of the nth occurrence of t, or -1 when there are fewer than
    ''' n.
    ''' </summary>
    Public Function GetNthIndex(s As String, t As Char, n As Integer) As Integer
        Dim count As Integer = 0
        For i As Integer = 0 To s.Length - 1
            If s(i) = t Then
                count += 1
                If count = n Then
                    Return i
                End If
            End If
        Next
        Return -1
    End Function

    Public Sub UpdateLabelColor(ByVal clr As Color, lbl As Control)
        lbl.BackColor = clr
        lbl.Update()
    End Sub

    ''' <summary>
    ''' Does nothing when either the form or the control is Nothing.
    ''' </summary>
    Public Sub SetDisplayLabelTextWithForm(ByVal sText As String, lbl As Control, frm As Form, ByVal bAppend As Boolean)
        If frm IsNot Nothing AndAlso lbl IsNot Nothing Then
            If frm.InvokeRequired Then
                frm.Invoke(New UpdateLabelTextDelegate(AddressOf UpdateLabelText), sText, lbl, bAppend)
            Else
                UpdateLabelText(sText, lbl, bAppend)
            End If
        End If
    End Sub

    Function GetLabelText(lbl As Control) As String
        Return lbl.Text
    End Function

    ''' <summary>
    ''' Returns an empty string when either argument is Nothing; otherwise reads Text on the form's
    ''' UI thread.
    ''' </summary>
    Public Function GetDisplayLabelTextWithForm(lbl As Control, frm As Form) As String

        If frm IsNot Nothing AndAlso lbl IsNot Nothing Then
            If frm.InvokeRequired Then
                Return CStr(frm.Invoke(New GetDisplayLabelTextDelegate(AddressOf GetLabelText), lbl))
            Else
                Return GetLabelText(lbl)
            End If
        End If
        Return ""
    End Function

End Module
