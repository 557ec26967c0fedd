' Runs a dialog that either enrolls up to three fingerprints or checks a live print against up to
' three stored templates. Callers open it through ShowFrmFingerPrintEnroll or
' ShowFrmFingerPrintVerify, which set the mode before ShowDialog. Load then opens the scanner and
' either clears the three slots and starts the timer-driven capture sequence, or fills the slots
' from the supplied FingerprintData. Each slot pairs a picture box, a panel and a template array.
' CurrentFpPicBox picks which picture box the scanner's image callback paints. Done closes with OK
' only once a template exists in enroll mode or a match has happened in verify mode, and closing
' the form closes the scanner.
Imports Suprema
Imports Ralvaria.Utilities
Imports Ralvaria.Forms
Imports Ralvaria.RFID
Imports Ralvaria.Models

Public Class frmFingerPrint
    Inherits Ralvaria.Forms.frmRTLBase

    '##################  Delegates to enable multi-thread updating of the form    ##################
    Private Delegate Sub UpdateDisplayDelegate(ByVal cColor As System.Drawing.Color, ByVal sMsg As String)
    Private Delegate Sub UpdatePictureBoxDelegate(ByRef pbox As PictureBox, ByRef image As Bitmap)
    Private Delegate Sub UpdateResultTextBoxDelegate(ByVal sText As String)

    ''' <summary>
    ''' Names the three slots; enrollment also walks them in this order, COMPARE1 to COMPARE3.
    ''' </summary>
    Private Enum FP_PICBOX
        COMPARE1
        COMPARE2
        COMPARE3
    End Enum
    ''' <summary>
    ''' ImageEvent reads this to decide where a scanned image goes, so it must name the right slot
    ''' before a capture starts; RunEnroll sets it and tmrRunCapture_Tick advances it.
    ''' </summary>
    Private CurrentFpPicBox As FP_PICBOX

    Dim m_ScannerManager As Suprema.UFScannerManager

    Private Const ENROLL_QUALITY As Integer = 530


    '##################  Private Class variables (fields)
    Dim m_baCompare1 As Byte() = Nothing
    Dim m_baCompare2 As Byte() = Nothing
    Dim m_baCompare3 As Byte() = Nothing
    ''' <summary>
    ''' Set to ISO_MINEX whenever either Show function gets OK, and handed back to the caller.
    ''' </summary>
    Dim m_iFpTemplateType As XPressEntry.modBiometrics.BIO_TEMPLATE_TYPE_INDEX
    Dim m_swCapture As New Stopwatch
    ''' <summary>
    ''' Load reads this flag, so it has to be set before ShowDialog; both Show functions do that
    ''' first.
    ''' </summary>
    Private bEnrollMode As Boolean = True ' else we are verifying
    Private m_bSkipAbortPrompt As Boolean = False
    ' Set when a live print has matched a stored template in verify mode.
    Private m_bVerifySuccess As Boolean = False

    ' storage of the FPs from the DB for VerifyOnly operations
    Private m_lstFPsForVerify As List(Of FingerprintData)

    ''' <summary>
    ''' Appends to the caller's lists without clearing them, so both lists must already exist. An
    ''' image and its template are added under the same test, which keeps their indexes aligned. For
    ''' example, if slots 1 and 3 hold images, each list gains two entries in the order slot 1, then
    ''' slot 3. Returns False and adds nothing unless the dialog ended with OK.
    ''' </summary>
    Public Function ShowFrmFingerPrintEnroll(
                  ByRef lstFPUserTemplates As List(Of Byte()),
                  ByRef lstImg As List(Of System.Drawing.Image),
                  ByRef iTemplateType As XPressEntry.modBiometrics.BIO_TEMPLATE_TYPE_INDEX) As Boolean

        bEnrollMode = True
        ' ShowDialog blocks until DialogResult is set: OK from Done, Cancel from Exit, or Abort
        ' from Load when the scanner won't open or an error occurs.
        If Me.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim iFpCount As Integer = 0

            If picCompareFP1.Image IsNot Nothing Then
                lstImg.Add(picCompareFP1.Image)
                lstFPUserTemplates.Add(m_baCompare1)
                iFpCount += 1
            End If
            If picCompareFP2.Image IsNot Nothing Then
                lstImg.Add(picCompareFP2.Image)
                lstFPUserTemplates.Add(m_baCompare2)
                iFpCount += 1
            End If
            If picCompareFP3.Image IsNot Nothing Then
                lstImg.Add(picCompareFP3.Image)
                lstFPUserTemplates.Add(m_baCompare3)
                iFpCount += 1
            End If

            m_iFpTemplateType = XPressEntry.modBiometrics.BIO_TEMPLATE_TYPE_INDEX.BIO_TEMPLATE_TYPE_ISO_MINEX
            iTemplateType = m_iFpTemplateType
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Stores the list before validating it, but returns False without showing the form when the
    ''' list is Nothing or empty. Load uses at most the first three entries.
    ''' </summary>
    Public Function ShowFrmFingerPrintVerify(
                  ByRef iTemplateType As XPressEntry.modBiometrics.BIO_TEMPLATE_TYPE_INDEX,
                  lstFPs As List(Of FingerprintData)) As Boolean
        bEnrollMode = False
        m_lstFPsForVerify = lstFPs

        If lstFPs Is Nothing Then
            Return False
        ElseIf lstFPs.Count = 0 Then
            Return False
        End If

        If Me.ShowDialog() = Windows.Forms.DialogResult.OK Then
            m_iFpTemplateType = XPressEntry.modBiometrics.BIO_TEMPLATE_TYPE_INDEX.BIO_TEMPLATE_TYPE_ISO_MINEX
            iTemplateType = m_iFpTemplateType
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Errors while closing the scanner are swallowed so that a scanner fault can't stop the form
    ''' from closing.
    ''' </summary>
    Private Sub frmFingerPrint_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        Try
            CloseFingerprintScanner()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Setting DialogResult to Abort here ends the modal dialog, so ShowDialog returns Abort and
    ''' the Show functions return False.
    ''' </summary>
    Private Sub frmFingerPrint_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        ApplyRTL()
        Try
            ' ImageEvent is handed over as the callback that receives each captured image.
            If Not OpenFingerprintScanner(Me, AddressOf Me.ImageEvent) Then
                DialogResult = Windows.Forms.DialogResult.Abort
                Exit Sub
            End If
            btnStartEnroll.Visible = bEnrollMode

            ' Fingerprint:  enroll 1,2,or 3 fingerprints
            If bEnrollMode Then
                Me.Text = GetLocalizedResource("frmFingerPrint_121_Fingerprint_Enrollment")

                ' Clears templates and disposes any images left on this instance, so an earlier
                ' capture can't slip into the lists returned by ShowFrmFingerPrintEnroll.
                m_baCompare1 = Nothing
                m_baCompare2 = Nothing
                m_baCompare3 = Nothing

                If picCompareFP1.Image IsNot Nothing Then
                    picCompareFP1.Image.Dispose()
                    picCompareFP1.Image = Nothing
                End If
                If picCompareFP2.Image IsNot Nothing Then
                    picCompareFP2.Image.Dispose()
                    picCompareFP2.Image = Nothing
                End If
                If picCompareFP3.Image IsNot Nothing Then
                    picCompareFP3.Image.Dispose()
                    picCompareFP3.Image = Nothing
                End If

                ' The form is made visible first; btnStart_Click then disables the controls and
                ' starts tmrRunCapture, so the captures run from timer ticks after Load returns.
                Show()

                btnStart_Click(sender, e)   ' automatically start the enroll

            Else
                Me.Text = GetLocalizedResource("frmFingerPrint_133_Fingerprint_Verification")
                m_bVerifySuccess = False

                ' Copies each stored template into a slot and shows its raw image. With two
                ' entries, slots 1 and 2 are filled and slot 3 stays empty; entries beyond the
                ' third are ignored.
                If m_lstFPsForVerify.Count > 0 Then
                    m_baCompare1 = m_lstFPsForVerify(0).template
                    Dim image As Bitmap = Ralvaria.Forms.modImageProcessing.ByteArrayToImage(m_lstFPsForVerify(0).raw_data)
                    UpdatePictureBox(picCompareFP1, image)
                End If

                If m_lstFPsForVerify.Count > 1 Then
                    m_baCompare2 = m_lstFPsForVerify(1).template
                    Dim image As Bitmap = Ralvaria.Forms.modImageProcessing.ByteArrayToImage(m_lstFPsForVerify(1).raw_data)
                    UpdatePictureBox(picCompareFP2, image)
                End If

                If m_lstFPsForVerify.Count > 2 Then
                    m_baCompare3 = m_lstFPsForVerify(2).template
                    Dim image As Bitmap = Ralvaria.Forms.modImageProcessing.ByteArrayToImage(m_lstFPsForVerify(2).raw_data)
                    UpdatePictureBox(picCompareFP3, image)
                End If

                Show()
            End If

        Catch ex As Exception
            ' Any failure during setup aborts the dialog after the message box.
            MsgBox("Error: " + modGeneral.GetExceptionText(ex, 25))
            DialogResult = Windows.Forms.DialogResult.Abort
        End Try
    End Sub

    '################################################   Image Events
    Sub ImageEvent(sender As Object, img As Bitmap)
        ' Called when fingerprint event is done
        Select Case CurrentFpPicBox
            ' This may run off the UI thread; UpdatePictureBox marshals the assignment back and
            ' disposes the image it replaces.
            Case FP_PICBOX.COMPARE1
                UpdatePictureBox(picCompareFP1, img)
            Case FP_PICBOX.COMPARE2
                UpdatePictureBox(picCompareFP2, img)
            Case FP_PICBOX.COMPARE3
                UpdatePictureBox(picCompareFP3, img)
        End Select
    End Sub

    ''' <summary>
    ''' In enroll mode accepts when any slot holds a non-empty template. In verify mode it accepts
    ''' only after a live print has matched a stored template.
    ''' </summary>
    Private Sub btnCreateAndSaveTemplate_Click(sender As Object, e As EventArgs) Handles btnDone.Click
        ' We have successfully created a new FP template or verified OK.

        If (bEnrollMode AndAlso ((m_baCompare1 IsNot Nothing AndAlso m_baCompare1.Length > 0) _
        OrElse (m_baCompare2 IsNot Nothing AndAlso m_baCompare2.Length > 0) _
        OrElse (m_baCompare3 IsNot Nothing AndAlso m_baCompare3.Length > 0))) _
        OrElse (Not bEnrollMode AndAlso m_bVerifySuccess) Then
            'Success
            DialogResult = Windows.Forms.DialogResult.OK
        Else
            UpdateDisplay(Color.Red, GetLocalizedResource("frmFingerPrint_188_Capture_a_fingerprint_first"))
        End If
    End Sub

    ''' <summary>
    ''' Double-clicking the picture also triggers this. In enroll mode it recaptures only slot 1; in
    ''' verify mode it compares a live print against slot 1's stored template.
    ''' </summary>
    Private Sub btnCaptureCompare1_Click(sender As Object, e As EventArgs) Handles btnCaptureCompare1.Click, picCompareFP1.DoubleClick
        If bEnrollMode Then
            RunEnroll(FP_PICBOX.COMPARE1)
        Else
            VerifyFP(picCompareFP1, m_baCompare1, pnlCompareFp1)
        End If
    End Sub

    Private Sub btnCaptureCompare2_Click(sender As Object, e As EventArgs) Handles btnCaptureCompare2.Click, picCompareFP2.DoubleClick
        If bEnrollMode Then
            RunEnroll(FP_PICBOX.COMPARE2)
        Else
            VerifyFP(picCompareFP2, m_baCompare2, pnlCompareFp2)
        End If
    End Sub

    Private Sub btnCaptureCompare3_Click(sender As Object, e As EventArgs) Handles btnCaptureCompare3.Click, picCompareFP3.DoubleClick
        If bEnrollMode Then
            RunEnroll(FP_PICBOX.COMPARE3)
        Else
            VerifyFP(picCompareFP3, m_baCompare3, pnlCompareFp3)
        End If
    End Sub

    ''' <summary>
    ''' Returns every slot to empty: images disposed, panel colours and tags reset, templates
    ''' dropped and the message box cleared.
    ''' </summary>
    Private Sub btnClearAll_Click(sender As Object, e As EventArgs) Handles btnClearAll.Click
        If picCompareFP1.Image IsNot Nothing Then
            picCompareFP1.Image.Dispose()
            picCompareFP1.Image = Nothing
        End If
        pnlCompareFp1.BackColor = Color.Transparent
        picCompareFP1.Tag = Nothing

        If picCompareFP2.Image IsNot Nothing Then
            picCompareFP2.Image.Dispose()
            picCompareFP2.Image = Nothing
        End If
        pnlCompareFp2.BackColor = Color.Transparent
        picCompareFP2.Tag = Nothing

        If picCompareFP3.Image IsNot Nothing Then
            picCompareFP3.Image.Dispose()
            picCompareFP3.Image = Nothing
        End If
        pnlCompareFp3.BackColor = Color.Transparent
        picCompareFP3.Tag = Nothing

        m_baCompare1 = Nothing
        m_baCompare2 = Nothing
        m_baCompare3 = Nothing

        txtMsg.Clear()
    End Sub

    ''' <summary>
    ''' Cancel makes the Show functions return False without touching the caller's lists.
    ''' </summary>
    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

#Region "+++++++++++++++++++++++++++ Form UI Presentation +++++++++++++++++++++++++++++++++++++++++++++++++"

    ''' <summary>
    ''' Only top-level controls are toggled; child controls follow their parent's Enabled state in
    ''' WinForms. The default argument disables, and passing False re-enables.
    ''' </summary>
    Private Sub DisableFormWhileScanning(Optional ByVal bCapturing As Boolean = True)
        For Each control As Control In Controls
            control.Enabled = (Not bCapturing)  ' turn off access to all controls within the form
        Next

    End Sub

    ''' <summary>
    ''' BeginInvoke does not wait, so a call from a worker thread returns before the colour changes.
    ''' An empty message changes only the colour and leaves txtMsg as it is; Update forces the
    ''' repaint at once.
    ''' </summary>
    Private Sub UpdateDisplay(ByVal cColor As System.Drawing.Color, ByVal Optional sMsg As String = "")
        If Me.InvokeRequired Then
            Dim d As New UpdateDisplayDelegate(AddressOf UpdateDisplay)
            Dim values() As Object = {cColor, sMsg}
            Me.BeginInvoke(d, values)
        Else
            Me.BackColor = cColor
            If sMsg <> "" Then
                txtMsg.Text = sMsg
            End If
            Update()
        End If
    End Sub

    ''' <summary>
    ''' Disposes the previous image before replacing it. Passing Nothing just clears the box.
    ''' </summary>
    Public Sub UpdatePictureBox(ByRef picbox As PictureBox, ByRef image As Bitmap)
        If picbox.InvokeRequired Then
            Dim d As New UpdatePictureBoxDelegate(AddressOf UpdatePictureBox)
            Dim values() As Object = {picbox, image}
            Me.BeginInvoke(d, values)
        Else
            If picbox.Image IsNot Nothing Then picbox.Image.Dispose()
            picbox.Image = Nothing
            If image IsNot Nothing Then
                picbox.Image = image
                picbox.Update()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same marshaling pattern as UpdateDisplay, but it always overwrites the text, even with an
    ''' empty string.
    ''' </summary>
    Public Sub UpdateResultTextBox(ByVal sText As String)
        If txtMsg.InvokeRequired Then
            Dim d As New UpdateResultTextBoxDelegate(AddressOf UpdateResultTextBox)
            Dim values() As Object = {sText}
            Me.BeginInvoke(d, values)
        Else
            txtMsg.Text = sText
            txtMsg.Update()
        End If
    End Sub


#End Region

#Region "================================ Fingerprint Region ======================================================"

    ''' <summary>
    ''' Empties the chosen slot before capturing, so a failed capture leaves that slot with no image
    ''' and no template. It returns True only when CaptureSingleFingerPrint reports RET_SUCCESS.
    ''' </summary>
    Private Function RunEnroll(ByVal iFPpicBox As FP_PICBOX) As Boolean
        UpdateDisplay(Color.LightBlue, "")

        CurrentFpPicBox = iFPpicBox

        Dim pb As PictureBox = Nothing
        Dim baEnrollTemplate As Byte() = Nothing
        Dim sResult As String

        Select Case CurrentFpPicBox
            Case FP_PICBOX.COMPARE1
                If picCompareFP1.Image IsNot Nothing Then
                    picCompareFP1.Image.Dispose()
                    picCompareFP1.Image = Nothing
                End If
                m_baCompare1 = Nothing
                pb = picCompareFP1

            Case FP_PICBOX.COMPARE2
                If picCompareFP2.Image IsNot Nothing Then
                    picCompareFP2.Image.Dispose()
                    picCompareFP2.Image = Nothing
                End If
                m_baCompare2 = Nothing
                pb = picCompareFP2

            Case FP_PICBOX.COMPARE3
                If picCompareFP3.Image IsNot Nothing Then
                    picCompareFP3.Image.Dispose()
                    picCompareFP3.Image = Nothing
                End If
                m_baCompare3 = Nothing
                pb = picCompareFP3

        End Select

        sResult = ""
        ' The live image is drawn into pb through ImageEvent, while the template comes back
        ' through baEnrollTemplate.
        If CaptureSingleFingerPrint(pb, baEnrollTemplate, 1, 10, sResult) = RET_VALUE.RET_SUCCESS Then
            Select Case CurrentFpPicBox
                Case FP_PICBOX.COMPARE1
                    ' ReDim to the exact length and then copying gives the slot its own array,
                    ' separate from the local buffer.
                    ReDim m_baCompare1(baEnrollTemplate.Length - 1)
                    Array.Copy(baEnrollTemplate, m_baCompare1, baEnrollTemplate.Length)
                Case FP_PICBOX.COMPARE2
                    ReDim m_baCompare2(baEnrollTemplate.Length - 1)
                    Array.Copy(baEnrollTemplate, m_baCompare2, baEnrollTemplate.Length)
                Case FP_PICBOX.COMPARE3
                    ReDim m_baCompare3(baEnrollTemplate.Length - 1)
                    Array.Copy(baEnrollTemplate, m_baCompare3, baEnrollTemplate.Length)
            End Select

            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Turns the panel green on a match and red on a failure or error, with a matching message. Any
    ''' other code from FP_LiveVerify leaves the panel and sresult as they were.
    ''' </summary>
    Private Function VerifyFingerprint(ByVal picBox As PictureBox,
                                       ByRef baTemplate As Byte(),
                                       ByVal pnl As Panel,
                                       ByRef sresult As String) As RET_VALUE

        ' Creates FP template, compares it to baTemplate, updates ui
        Dim iResult As RET_VALUE

        If iResult = RET_VALUE.RET_SUCCESS Then

            Dim sVerifyResult As String = ""
            iResult = FP_LiveVerify(picBox, baTemplate, sVerifyResult)

            Select Case iResult
                Case RET_VALUE.RET_SUCCESS
                    pnl.BackColor = Color.LimeGreen
                    sresult = "Successful match!"

                Case RET_VALUE.RET_FAILURE
                    pnl.BackColor = Color.Red
                    sresult = "Fingerprints do not match."

                Case RET_VALUE.RET_ERROR
                    pnl.BackColor = Color.Red
                    sresult = sVerifyResult

            End Select
        Else    ' We are not here to validate 
            sresult = "Comparison fingerprint successfully captured and template created."
        End If

        Return iResult

    End Function


    ''' <summary>
    ''' Disables the whole form while waiting for a finger, then restores it and shows the outcome.
    ''' A success sets m_bVerifySuccess, and a later failure does not clear it, so Done stays
    ''' allowed after any one match.
    ''' </summary>
    Private Function VerifyFP(ByRef picBox As PictureBox,
                              ByRef baTemplate As Byte(),
                              pnl As Panel,
                              Optional bChangeFormColorOnSuccess As Boolean = True,
                              Optional ByRef sTimeMsg As String = "",
                              Optional ByVal bAppendTimeMsgToResult As Boolean = False) As RET_VALUE

        Dim stpCapture As New Stopwatch : stpCapture.Start()
        Dim sVerifyResult As String = ""
        Me.Enabled = False

        ' Change the result message to let the user know we are actively trying to verify

        txtMsg.Text = "Waiting for Finger..."
        txtMsg.Update()

        Dim iResult As RET_VALUE = RET_VALUE.RET_ERROR

        ' Create the temp box to show the captured image on a layer above our controls on
        ' a panel in the scroll window
        Using TempPicBox As New PictureBox
            ' The temporary box sits on the same parent with the same bounds, brought to the
            ' front, so the live scan covers the stored print without replacing it; Using disposes
            ' it afterwards.
            TempPicBox.Parent = picBox.Parent
            TempPicBox.Bounds = picBox.Bounds
            TempPicBox.Show()
            TempPicBox.BringToFront()
            TempPicBox.Refresh()

            iResult = VerifyFingerprint(TempPicBox, baTemplate, pnl, sVerifyResult)

            ' Remove it, since all other FP processing uses the picbox directly
            TempPicBox.Hide()

        End Using

        If iResult = RET_VALUE.RET_SUCCESS Then
            sVerifyResult = "Verify Success"
            m_bVerifySuccess = True
        Else
            '  Scan Image is not a match
            sVerifyResult = "Verification Failed!"
        End If
        Me.Enabled = True
        If (iResult = RET_VALUE.RET_SUCCESS) Then
            UpdateDisplay(Color.LimeGreen, "")
        Else
            UpdateDisplay(Color.Red, sVerifyResult)
        End If

        txtMsg.Text = sVerifyResult
        txtMsg.Update()
        ' Elapsed time covers the whole wait, capture and compare, and is returned through
        ' sTimeMsg. It is appended to the text only when asked.
        sTimeMsg = vbNewLine & "Capture Scan (ms): " & stpCapture.Elapsed.TotalMilliseconds

        If bAppendTimeMsgToResult Then
            txtMsg.Text += sTimeMsg
        End If

        ' update the result text after 3 seconds
        tmrDisplayResult.Enabled = False
        ' Turning the timer off and on restarts its interval, so the colour reset is timed from
        ' the most recent verify and not from an earlier one.
        tmrDisplayResult.Enabled = True

        Return iResult
    End Function

#End Region

    ''' <summary>
    ''' Fires once, because it disables itself; it returns the background to light blue and keeps
    ''' the result text.
    ''' </summary>
    Private Sub tmrDisplayResult_Tick(sender As Object, e As EventArgs) Handles tmrDisplayResult.Tick
        tmrDisplayResult.Enabled = False
        UpdateDisplay(Color.LightBlue, "")
    End Sub

    ''' <summary>
    ''' Maps a match result to a colour: green for success, orange for failure, and red with the
    ''' returned detail for an error.
    ''' </summary>
    Private Sub btnVerifyUser_Click(sender As Object, e As EventArgs)
        Dim retMsg As String = ""
        Dim retVal As RET_VALUE

        If retVal = RET_VALUE.RET_SUCCESS Then
            UpdateDisplay(Color.LimeGreen, "Match Success.")
        ElseIf retVal = RET_VALUE.RET_FAILURE Then
            UpdateDisplay(Color.Orange, "Match Failure.")
        ElseIf retVal = RET_VALUE.RET_ERROR Then
            UpdateDisplay(Color.Red, "Match Error:" & retMsg)
        End If
    End Sub

    ''' <summary>
    ''' Always restarts the automatic enrollment at slot 1, with the form disabled until the
    ''' sequence finishes or fails.
    ''' </summary>
    Private Sub btnStart_Click(sender As Object, e As EventArgs) Handles btnStartEnroll.Click
        CurrentFpPicBox = FP_PICBOX.COMPARE1
        DisableFormWhileScanning()
        m_swCapture.Reset()
        m_swCapture.Start()
        tmrRunCapture.Enabled = True
    End Sub

    ''' <summary>
    ''' The static RunLock keeps a tick that arrives while a previous tick is still capturing from
    ''' starting a second capture. The Finally block releases it even after an exception.
    ''' </summary>
    Private Sub tmrRunCapture_Tick(sender As Object, e As EventArgs) Handles tmrRunCapture.Tick
        Static RunLock As Boolean = False
        If RunLock Then Exit Sub

        Try
            RunLock = True

            If bEnrollMode Then

                ' Is the only mode right now
                m_swCapture.Reset()
                m_swCapture.Start()

                ' The slot advances only after a success, so a failed capture is retried on the
                ' same slot at the next tick. For example: slot 1 succeeds and moves to 2; slot 2
                ' fails and is retried; slot 3 succeeds and ends the sequence.
                Dim ok As Boolean = RunEnroll(CurrentFpPicBox)
                ' user interface
                DisableFormWhileScanning()

                ' proceed to next - or finish?
                If ok Then
                    ' A success on COMPARE3 leaves the slot unchanged; the timer is stopped
                    ' instead.
                    If CurrentFpPicBox = FP_PICBOX.COMPARE1 Then
                        CurrentFpPicBox = FP_PICBOX.COMPARE2
                    ElseIf CurrentFpPicBox = FP_PICBOX.COMPARE2 Then
                        CurrentFpPicBox = FP_PICBOX.COMPARE3
                    ElseIf CurrentFpPicBox = FP_PICBOX.COMPARE3 Then
                        ' The form is re-enabled only here, after the third success, or in the
                        ' error handler.
                        DisableFormWhileScanning(False)
                        tmrRunCapture.Enabled = False
                    End If
                End If
            End If

        Catch ex As Exception
            ' An exception stops the sequence, re-enables the form and shows the error in red;
            ' slots captured before it keep their templates.
            RunLock = False
            tmrRunCapture.Enabled = False
            DisableFormWhileScanning(False)
            UpdateDisplay(Color.Red, "Error: " + modGeneral.GetExceptionText(ex, 25))

        Finally
            RunLock = False
        End Try

    End Sub

End Class
