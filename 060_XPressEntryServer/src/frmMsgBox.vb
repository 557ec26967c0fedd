' Shows a styled message dialog with a configurable number of buttons, colours, font size and
' optional timed auto-close. MessageBox and MessageBoxShow only store their options in fields and
' then call ShowDialog or Show; the Load handler reads those fields to label buttons, apply
' colours and bounds, and record the load time. MessageBox blocks and returns the chosen result.
' MessageBoxShow returns at once and reports Cancel only through the supplied
' CancellationTokenSource. The timer measures from the load time and closes the form with Abort.
Imports System.Threading

Public Class frmMsgBox
    Inherits Ralvaria.Forms.frmRTLBase

    Dim m_iMsgBoxStyle As MsgBoxStyle = MsgBoxStyle.OkOnly
    Dim m_sMsg As String = ""   'Message to be displayed to user
    Dim m_bRet As MsgBoxResult  'Store return value
    Dim m_dtFormLoad As Date
    Dim m_iFontSize As Integer
    Dim m_ForeColor As Color
    Dim m_BackColor As Color
    Dim m_BorderColor As Color
    Dim m_CallingFormBounds As Rectangle

    Dim m_iTimeToShowInSec As Integer
    Dim m_CancelTokenSource As CancellationTokenSource = Nothing
    Dim m_bTopMost As Boolean = False

    ''' <summary>
    ''' Blocks until the dialog closes, then returns m_bRet as set by a button click or by the
    ''' timer. Null colours fall back to black background, aqua border and white text.
    ''' </summary>
    Public Function MessageBox(ByVal sMsg As String, Optional iMsgBoxStyle As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional iFontSize As Integer = 10,
                               Optional cBackColor As Color? = Nothing, Optional cBorderColor As Color? = Nothing, Optional cForeColor As Color? = Nothing,
                               Optional callingForm As Form = Nothing, Optional iTimeToShowInSec As Integer = 0) As MsgBoxResult

        ' Without a calling form the bounds stay empty, so Load keeps the form's own size and
        ' position.
        If (callingForm IsNot Nothing) Then m_CallingFormBounds = callingForm.Bounds

        m_iTimeToShowInSec = iTimeToShowInSec

        If (cBackColor Is Nothing) Then m_BackColor = Color.Black Else m_BackColor = cBackColor.Value
        If (cBorderColor Is Nothing) Then m_BorderColor = Color.Aqua Else m_BorderColor = cBorderColor.Value
        If (cForeColor Is Nothing) Then m_ForeColor = Color.White Else m_ForeColor = cForeColor.Value

        ' Critical is turned into OkOnly, so Load shows a single OK button for it.
        If (iMsgBoxStyle = MsgBoxStyle.Critical) Then iMsgBoxStyle = MsgBoxStyle.OkOnly
        m_iMsgBoxStyle = iMsgBoxStyle
        m_sMsg = sMsg
        m_iFontSize = iFontSize
        ' Only this modal path sets TopMost; MessageBoxShow never sets m_bTopMost.
        m_bTopMost = True
        Me.ShowDialog()
        Return m_bRet
    End Function

    ''' <summary>
    ''' Modeless variant with no return value; a caller learns of Cancel only when the given token
    ''' source is cancelled.
    ''' </summary>
    Public Sub MessageBoxShow(ByVal sMsg As String, Optional iMsgBoxStyle As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional iFontSize As Integer = 10,
                               Optional cBackColor As Color? = Nothing, Optional cBorderColor As Color? = Nothing, Optional cForeColor As Color? = Nothing,
                               Optional callingForm As Form = Nothing, Optional iTimeToShowInSec As Integer = 0, Optional cancelToken As CancellationTokenSource = Nothing)

        If (callingForm IsNot Nothing) Then m_CallingFormBounds = callingForm.Bounds

        m_iTimeToShowInSec = iTimeToShowInSec

        If (cBackColor Is Nothing) Then m_BackColor = Color.Black Else m_BackColor = cBackColor.Value
        If (cBorderColor Is Nothing) Then m_BorderColor = Color.Aqua Else m_BorderColor = cBorderColor.Value
        If (cForeColor Is Nothing) Then m_ForeColor = Color.White Else m_ForeColor = cForeColor.Value

        If (iMsgBoxStyle = MsgBoxStyle.Critical) Then iMsgBoxStyle = MsgBoxStyle.OkOnly
        m_iMsgBoxStyle = iMsgBoxStyle
        m_sMsg = sMsg
        m_iFontSize = iFontSize
        m_CancelTokenSource = cancelToken
        Me.Show()
    End Sub
    Private Sub frmMsgBox_Load(sender As Object, e As EventArgs) Handles Me.Load
        Call ApplyRTL()

        'Mod parameter is ignored. m_bRet is returned and the default button dictates it's value.
        'Change button text if required.
        'I.e. to change yes to accept set paramter x = vbOKCancel, and change button 1 text to "Accept"
        Select Case m_iMsgBoxStyle
            ' ButtonClicked maps results by matching button text against these same resource keys,
            ' so changing a key here breaks that mapping. For example, YesNoCancel puts Cancel on
            ' btn1, No on btn2 and Yes on btn3.
            Case MsgBoxStyle.OkCancel : btn1.Text = GetLocalizedResource("frmMsgBox_54_Cancel") : btn1.Show() : btn2.Text = GetLocalizedResource("frmMsgBox_55_Ok") : btn2.Show() : btn3.Hide()
            Case MsgBoxStyle.OkOnly : btn1.Text = GetLocalizedResource("frmMsgBox_55_Ok") : btn1.Show() : btn2.Hide() : btn3.Hide()
            Case MsgBoxStyle.YesNo : btn1.Text = GetLocalizedResource("frmMain_9632_No") : btn1.Show() : btn2.Text = GetLocalizedResource("frmMain_9635_Yes") : btn2.Show() : btn3.Hide()
            Case MsgBoxStyle.YesNoCancel : btn1.Text = GetLocalizedResource("frmMsgBox_54_Cancel") : btn1.Show() : btn2.Text = GetLocalizedResource("frmMain_9632_No") : btn2.Show() : btn3.Text = GetLocalizedResource("frmMain_9635_Yes") : btn3.Show()
            ' Information has no buttons, so only the timer can close it; a zero or negative
            ' duration throws from Load.
            Case MsgBoxStyle.Information : btn1.Hide() : btn2.Hide() : btn3.Hide() : If (m_iTimeToShowInSec <= 0) Then Throw New Exception(GetLocalizedResource("frmMsgBox_77_Must_Set_a_Duration_for_Information_Type_Dialog"))
            Case Else 'else assume ok only.
        End Select

        If (m_iTimeToShowInSec > 0) Then tmrAutoClose.Enabled = True

        ' Both width and height must be positive, which excludes the empty default Rectangle.
        If (m_CallingFormBounds.Height > 0 AndAlso m_CallingFormBounds.Width > 0) Then Bounds = m_CallingFormBounds


        lblMsg.ForeColor = m_ForeColor
        lblMsg.BackColor = m_BackColor
        Me.BackColor = m_BorderColor
        pnlButtons.BackColor = m_BackColor
        pnlButtons.Width = lblMsg.Width
        pnlButtons.Left = lblMsg.Left

        lblMsg.Text = m_sMsg
        lblMsg.Font = New Font(lblMsg.Font.Name, m_iFontSize, FontStyle.Regular)

        TopMost = m_bTopMost
        BringToFront()

        ' Recorded last, so the auto-close countdown starts after the layout work has run.
        m_dtFormLoad = Now
    End Sub
    Private Sub ButtonClicked(sender As Button, e As EventArgs) Handles btn1.Click, btn2.Click, btn3.Click

        ' Text that matches no resource key leaves m_bRet unchanged.
        Select Case sender.Text
            Case GetLocalizedResource("frmMsgBox_55_Ok") : m_bRet = MsgBoxResult.Ok
            Case GetLocalizedResource("frmMsgBox_54_Cancel")
                If (m_CancelTokenSource IsNot Nothing) Then m_CancelTokenSource.Cancel()
                m_bRet = MsgBoxResult.Cancel
            Case GetLocalizedResource("frmMain_9635_Yes") : m_bRet = MsgBoxResult.Yes
            Case GetLocalizedResource("frmMain_9632_No") : m_bRet = MsgBoxResult.No
            Case Else
        End Select

        ' MsgBoxResult values share their numbers with DialogResult (Ok 1, Cancel 2, Yes 6, No 7),
        ' so the cast keeps the meaning. In modal use, setting this also ends ShowDialog.
        Me.DialogResult = m_bRet

        ' With a token source, only Ok closes the form. Cancel signals the token and leaves the
        ' form open, as do Yes and No.
        If (m_CancelTokenSource Is Nothing OrElse m_bRet = MsgBoxResult.Ok) Then Me.Close()

    End Sub

    Private Sub tmrAutoClose_Tick(sender As Object, e As EventArgs) Handles tmrAutoClose.Tick
        ' With a duration of 5, the form closes on the first tick at least 5 seconds after load.
        ' That can be up to one timer interval later.
        If (m_iTimeToShowInSec > 0 AndAlso (Now - m_dtFormLoad) >= New TimeSpan(0, 0, m_iTimeToShowInSec)) Then
            tmrAutoClose.Enabled = False
            ' Abort marks a timeout, which no button can produce.
            m_bRet = MsgBoxResult.Abort
            Me.Close()
        End If
    End Sub
End Class
