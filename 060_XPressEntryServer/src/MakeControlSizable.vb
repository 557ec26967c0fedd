''' <summary>
''' Lets the user resize or move an attached WinForms control at run time by dragging it, using
''' Windows' own sizing and moving. Associate hooks the control's MouseMove, MouseDown and
''' MouseLeave events. MouseMove classifies the pointer position against the control's edges, sets
''' the cursor and records a ResizingMode in m_resizeMode. MouseDown then calls DoResizing, which
''' releases mouse capture and sends WM_SYSCOMMAND with the drag command for that mode, so the
''' position at the last move decides what a press does. Dispose unhooks the events, and Update
''' swaps to another control.
''' </summary>
Public Class MakeControlSizable
    ''' <summary>
    ''' Written only by the MouseMove handler and read by DoResizing; its None default means a press
    ''' before any mouse move moves the control instead of resizing it.
    ''' </summary>
    Private m_resizeMode As ResizingMode = MakeControlSizable.ResizingMode.None
    ''' <summary>
    ''' Nothing until Associate runs and again after Dispose; the handlers dereference it without
    ''' checks.
    ''' </summary>
    Private m_ctlTarget As Control

    Private Class NativeCalls

        Public Const WM_SYSCOMMAND As Integer = &H112

        Public Const SC_DRAGMOVE As Integer = &HF012
        Public Const SC_DRAGSIZE_N As Integer = &HF003
        Public Const SC_DRAGSIZE_S As Integer = &HF006
        Public Const SC_DRAGSIZE_E As Integer = &HF002
        Public Const SC_DRAGSIZE_W As Integer = &HF001
        Public Const SC_DRAGSIZE_NW As Integer = &HF004
        Public Const SC_DRAGSIZE_NE As Integer = &HF005
        Public Const SC_DRAGSIZE_SW As Integer = &HF007
        Public Const SC_DRAGSIZE_SE As Integer = &HF008

        Public Declare Function SendMessage Lib "USER32.DLL" Alias "SendMessage" (ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As Integer, ByRef lParam As IntPtr) As IntPtr
        Private Declare Function ReleaseCaptureNative Lib "USER32.DLL" Alias "ReleaseCapture" () As Integer

        ''' <summary>
        ''' The native call takes no window; hwnd is accepted only to keep this signature.
        ''' </summary>
        Public Shared Function ReleaseCapture(ByVal hwnd As IntPtr) As Integer
            Return ReleaseCaptureNative()
        End Function

    End Class

    Public Sub New()

    End Sub

    Public Sub New(ctlTarget As Control)
        Me.Associate(ctlTarget)
    End Sub

    ''' <summary>
    ''' Does not unhook a previously associated control; Update calls Dispose first for that.
    ''' </summary>
    Public Sub Associate(ctlTarget As Control)
        Me.m_ctlTarget = ctlTarget

        AddHandler m_ctlTarget.MouseLeave, AddressOf ctlTarget_MouseLeave
        AddHandler m_ctlTarget.MouseDown, AddressOf ctlTarget_MouseDown
        AddHandler m_ctlTarget.MouseMove, AddressOf ctlTarget_MouseMove

    End Sub

    ''' <summary>
    ''' The order matters: Dispose removes the handlers while m_ctlTarget still names the old
    ''' control, before Associate overwrites it.
    ''' </summary>
    Public Sub Update(ctlTarget As Control)
        Me.Dispose()
        Application.DoEvents()
        Me.Associate(ctlTarget)
    End Sub

    Public Sub Dispose()
        ' A no-op when nothing is attached, so calling it twice or before Associate does nothing.
        If Not IsNothing(Me.m_ctlTarget) Then
            RemoveHandler m_ctlTarget.MouseLeave, AddressOf ctlTarget_MouseLeave
            RemoveHandler m_ctlTarget.MouseDown, AddressOf ctlTarget_MouseDown
            RemoveHandler m_ctlTarget.MouseMove, AddressOf ctlTarget_MouseMove
            Me.m_ctlTarget = Nothing
        End If
    End Sub

    Private Sub ctlTarget_MouseLeave(sender As Object, e As EventArgs)
        ' Only the cursor is reset; m_resizeMode keeps the last zone, which matters only if a
        ' MouseDown arrives without a new move.
        m_ctlTarget.Cursor = Cursors.Default
    End Sub

    Private Sub ctlTarget_MouseDown(sender As Object, e As EventArgs)
        ' Fires for any mouse button, since the arguments are not inspected.
        Me.DoResizing()
    End Sub

    Private Sub ctlTarget_MouseMove(sender As Object, e2 As EventArgs)
        ' The handler is declared with EventArgs, so the cast recovers X and Y from the
        ' MouseEventArgs that MouseMove supplies.
        Dim e As MouseEventArgs = DirectCast(e2, MouseEventArgs)
        ' Corners are tested before their edges, so a point near both gets the diagonal mode. With
        ' Width 200 and ClientSize.Height 100, the point (196, 97) fails the left tests and the
        ' top-right test; then |196-200| = 4 < 7 and |97-100| = 3 < 5, so BottomRight is chosen.
        ' The right-side tests measure against Width, and two of them use a 7-pixel band; the
        ' others use 5 pixels.
        If e.X < 5 AndAlso e.Y < 5 Then
            m_ctlTarget.Cursor = Cursors.SizeNWSE
            m_resizeMode = ResizingMode.TopLeft
        ElseIf e.X < 5 AndAlso Math.Abs(e.Y - m_ctlTarget.ClientSize.Height) < 5 Then
            m_ctlTarget.Cursor = Cursors.SizeNESW
            m_resizeMode = ResizingMode.BottomLeft
        ElseIf e.X < 5 Then
            m_ctlTarget.Cursor = Cursors.SizeWE
            m_resizeMode = ResizingMode.Left
        ElseIf Math.Abs(e.X - m_ctlTarget.Width) < 5 AndAlso e.Y < 5 Then
            m_ctlTarget.Cursor = Cursors.SizeNESW
            m_resizeMode = ResizingMode.TopRight
        ElseIf Math.Abs(e.X - m_ctlTarget.Width) < 7 AndAlso Math.Abs(e.Y - m_ctlTarget.ClientSize.Height) < 5 Then
            m_ctlTarget.Cursor = Cursors.SizeNWSE
            m_resizeMode = ResizingMode.BottomRight
        ElseIf Math.Abs(e.X - m_ctlTarget.Width) < 7 Then
            m_ctlTarget.Cursor = Cursors.SizeWE
            m_resizeMode = ResizingMode.Right
        ElseIf Math.Abs(e.Y - m_ctlTarget.ClientSize.Height) < 5 Then
            m_ctlTarget.Cursor = Cursors.SizeNS
            m_resizeMode = ResizingMode.Bottom
        ElseIf e.Y < 5 Then
            m_ctlTarget.Cursor = Cursors.SizeNS
            m_resizeMode = ResizingMode.Top
        Else
            ' Interior points show the move cursor and select None, which DoResizing turns into a
            ' drag-move.
            m_ctlTarget.Cursor = Cursors.SizeAll
            m_resizeMode = ResizingMode.None
        End If
    End Sub

    Private Sub DoResizing()
        ' Reading Handle creates the window handle if it does not exist yet.
        Dim hWndTarget As IntPtr = m_ctlTarget.Handle
        Dim retVal As New IntPtr(0)

        ' Each case first releases the mouse capture the control holds after MouseDown. It then
        ' sends WM_SYSCOMMAND so Windows tracks the size or move in the chosen direction; retVal
        ' only fills the lParam argument.
        Select Case m_resizeMode
            Case ResizingMode.Bottom
                NativeCalls.ReleaseCapture(hWndTarget)
                NativeCalls.SendMessage(hWndTarget, NativeCalls.WM_SYSCOMMAND, NativeCalls.SC_DRAGSIZE_S, retVal)
                Exit Sub
            Case ResizingMode.Right
                NativeCalls.ReleaseCapture(hWndTarget)
                NativeCalls.SendMessage(hWndTarget, NativeCalls.WM_SYSCOMMAND, NativeCalls.SC_DRAGSIZE_E, retVal)
                Exit Sub
            Case ResizingMode.BottomRight
                NativeCalls.ReleaseCapture(hWndTarget)
                NativeCalls.SendMessage(hWndTarget, NativeCalls.WM_SYSCOMMAND, NativeCalls.SC_DRAGSIZE_SE, retVal)
                Exit Sub
            Case ResizingMode.TopRight
                NativeCalls.ReleaseCapture(hWndTarget)
                NativeCalls.SendMessage(hWndTarget, NativeCalls.WM_SYSCOMMAND, NativeCalls.SC_DRAGSIZE_NE, retVal)
                Exit Sub
            Case ResizingMode.Top
                NativeCalls.ReleaseCapture(hWndTarget)
                NativeCalls.SendMessage(hWndTarget, NativeCalls.WM_SYSCOMMAND, NativeCalls.SC_DRAGSIZE_N, retVal)
                Exit Sub
            Case ResizingMode.TopLeft
                NativeCalls.ReleaseCapture(hWndTarget)
                NativeCalls.SendMessage(hWndTarget, NativeCalls.WM_SYSCOMMAND, NativeCalls.SC_DRAGSIZE_NW, retVal)
                Exit Sub
            Case ResizingMode.Left
                NativeCalls.ReleaseCapture(hWndTarget)
                NativeCalls.SendMessage(hWndTarget, NativeCalls.WM_SYSCOMMAND, NativeCalls.SC_DRAGSIZE_W, retVal)
                Exit Sub
            Case ResizingMode.BottomLeft
                NativeCalls.ReleaseCapture(hWndTarget)
                NativeCalls.SendMessage(hWndTarget, NativeCalls.WM_SYSCOMMAND, NativeCalls.SC_DRAGSIZE_SW, retVal)
                Exit Sub
            Case ResizingMode.None
                NativeCalls.ReleaseCapture(hWndTarget)
                NativeCalls.SendMessage(hWndTarget, NativeCalls.WM_SYSCOMMAND, NativeCalls.SC_DRAGMOVE, retVal)
                Exit Sub
        End Select
    End Sub

    ''' <summary>
    ''' None means no edge zone and maps to SC_DRAGMOVE rather than to a size command.
    ''' </summary>
    Private Enum ResizingMode
        TopLeft
        Left
        BottomLeft
        Top
        TopRight
        Right
        BottomRight
        Bottom
        None
    End Enum
End Class
