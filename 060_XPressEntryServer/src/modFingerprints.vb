' Finds which fingerprint reader is attached, opens it, and runs enrollment captures and live
' verification on it, branching everywhere on the shared g_iFPScannerType. OpenFingerprintScanner
' must run first: it calls DetectFingerprintType, which writes that type, and then creates either
' the Morpho device object or the Suprema scanner and matcher that the capture and verify
' functions dereference. Morpho calls return a template or a score directly. Suprema calls only
' start capturing, and the frames arrive later through CaptureEvent, which hands them to the
' delegate stored at open time. CloseFingerprintScanner releases whichever device that same type
' points to.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports Morpho
Imports Morpho.MorphoSmart
Imports Morpho.MorphoAcquisition
Imports Suprema


Public Module modFingerprints
    ''' <summary>
    ''' Created once by OpenFingerprintScanner and reused until CloseFingerprintScanner disposes it
    ''' and sets it back to Nothing.
    ''' </summary>
    Private objMorphoSmartDevice As MorphoSmartDevice = Nothing
    Private cSupremaScanner As UFScanner = Nothing
    ''' <summary>
    ''' Replaced by a new manager on every detection and on every Suprema open. Calling Uninit on it
    ''' is how CloseFingerprintScanner shuts Suprema down.
    ''' </summary>
    Private m_ScannerManager As UFScannerManager


    ''' <summary>
    ''' Overwritten through the ByRef argument each time OpenFingerprintScanner runs detection, so
    ''' this start value only holds until the first open.
    ''' </summary>
    Public g_iFPScannerType As XPressEntry.modBiometrics.FINGERPRINT_TYPE = XPressEntry.modBiometrics.FINGERPRINT_TYPE.FPT_SUPREMA


    Private Const ENROLL_QUALITY As Integer = 530
    Private m_iFpTemplateType As XPressEntry.modBiometrics.BIO_TEMPLATE_TYPE_INDEX


    ''' <summary>
    ''' RET_FAILURE is returned only when a Morpho verify score is 5000 or below. RET_ERROR covers
    ''' device status errors, thrown exceptions and the Suprema verify path.
    ''' </summary>
    Public Enum RET_VALUE As Integer
        RET_ERROR = -1
        RET_SUCCESS = 0
        RET_FAILURE = 1
    End Enum

    Private cSupremaMatcher As UFMatcher = Nothing
    ''' <summary>
    ''' Set from OpenFingerprintScanner's imageEvent argument. CaptureEvent forwards Suprema frames
    ''' to it and does nothing while it is Nothing.
    ''' </summary>
    Private RaiseFingerprintCaptureEvent As FingerprintCaptureEvent = Nothing

    Public Delegate Sub FingerprintCaptureEvent(ByVal sender As Object, ByVal img As Bitmap)

    ''' <summary>
    ''' Checks the Morpho SDK first and the Suprema SDK second, so both can shape the result. It
    ''' returns True when either reports a device, and iType stays at -1 when neither does.
    ''' </summary>
    Public Function DetectFingerprintType(ByRef callingForm As Form, ByRef iType As XPressEntry.modBiometrics.FINGERPRINT_TYPE) As Boolean
        Dim bOK As Boolean
        bOK = False
        iType = -1

        Dim dev As MorphoSmart.MorphoSmartDevice
        dev = New MorphoSmart.MorphoSmartDevice
        Dim aDevices As String()
        aDevices = dev.GetConnectedDevices
        If aDevices IsNot Nothing AndAlso aDevices.Length > 0 Then
            iType = XPressEntry.modBiometrics.FINGERPRINT_TYPE.FPT_MORPHO
            dev.Dispose()
            dev = Nothing
            bOK = True
        End If

        ' Any exception from the Suprema SDK is swallowed and counts as no Suprema reader.
        Dim bSupremaOK As Boolean = False
        Try
            m_ScannerManager = New UFScannerManager(callingForm)
            Dim status As UFS_STATUS
            status = m_ScannerManager.Init()
            If status = UFS_STATUS.OK AndAlso m_ScannerManager.Scanners.Count > 0 Then
                bSupremaOK = True
            End If
        Catch ex As Exception

        End Try
        If bSupremaOK Then
            bOK = True
            ' iType starts at -1 and may have been set by the Morpho check, so the outcome depends
            ' on whether iType still equals FPT_UNKNOWN here. If it does not, FPT_ACCURATE is
            ' reported instead of FPT_SUPREMA.
            If iType <> XPressEntry.modBiometrics.FINGERPRINT_TYPE.FPT_UNKNOWN Then
                iType = XPressEntry.modBiometrics.FINGERPRINT_TYPE.FPT_ACCURATE
            Else
                iType = XPressEntry.modBiometrics.FINGERPRINT_TYPE.FPT_SUPREMA
            End If

        End If


        Return bOK
    End Function

    ''' <summary>
    ''' These three handlers are registered with the Morpho device in OpenFingerprintScanner and
    ''' have empty bodies. Images therefore reach the picture box only through SetDisplayHandle or
    ''' the enrollment result.
    ''' </summary>
    Private Sub MorphoEnrollmentEvent(ByVal captureIndex As Integer)

    End Sub

    Private Sub MorphoFingerEvent(ByVal fingerposition As Integer)
    End Sub

    Private Sub MorphoImageEvent(ByVal imageBuffer As Byte(), ByVal NbLine As Integer, ByVal NbColumn As Integer, ByVal Resolution As Integer)

    End Sub

    ''' <summary>
    ''' Returns True only when the detected type is FPT_MORPHO or FPT_SUPREMA and that device opens.
    ''' Any other detected type, such as FPT_ACCURATE, matches neither branch and returns False.
    ''' </summary>
    Public Function OpenFingerprintScanner(ByRef callingForm As Form, ByVal imageEvent As FingerprintCaptureEvent) As Boolean
        Dim bSupremaScannerOK As Boolean
        Dim bOK As Boolean
        bOK = False
        bSupremaScannerOK = False

        If DetectFingerprintType(callingForm, g_iFPScannerType) = False Then
            Return False
        End If

        RaiseFingerprintCaptureEvent = imageEvent

        If g_iFPScannerType = XPressEntry.modBiometrics.FINGERPRINT_TYPE.FPT_MORPHO Then
            Try
                If objMorphoSmartDevice Is Nothing Then
                    objMorphoSmartDevice = New MorphoSmartDevice()
                    ' Uses the first connected Morpho device. Indexing the device list throws if
                    ' nothing is listed, and the Catch turns that into False.
                    objMorphoSmartDevice.SetActiveDevice(objMorphoSmartDevice.GetConnectedDevices()(0))
                    objMorphoSmartDevice.SetTemplateFormat(TemplateFormat.MORPHO_PK_MAT)
                    objMorphoSmartDevice.RegisterFingerEvent(AddressOf MorphoFingerEvent)
                    objMorphoSmartDevice.RegisterEnrollmentEvent(AddressOf MorphoEnrollmentEvent)
                    objMorphoSmartDevice.RegisterImageEvent(AddressOf MorphoImageEvent)
                End If
                g_iFPScannerType = XPressEntry.modBiometrics.FINGERPRINT_TYPE.FPT_MORPHO
                bOK = True
            Catch ex As Exception
                bOK = False
            End Try

        ElseIf g_iFPScannerType = XPressEntry.modBiometrics.FINGERPRINT_TYPE.FPT_SUPREMA Then
            Try
                m_ScannerManager = New UFScannerManager(callingForm)
                Dim status As UFS_STATUS
                status = m_ScannerManager.Init()
                ' Init's status is not checked here. The scanner count alone decides, and scanner
                ' 0 is used when several are attached.
                If m_ScannerManager.Scanners.Count > 0 Then
                    bSupremaScannerOK = True

                    cSupremaScanner = m_ScannerManager.Scanners(0)
                End If
            Catch ex As Exception

            End Try
            ' If no scanner was found, the type drops to FPT_UNKNOWN. The later capture and verify
            ' calls send that type down their Morpho branch.
            If cSupremaScanner IsNot Nothing Then
                g_iFPScannerType = XPressEntry.modBiometrics.FINGERPRINT_TYPE.FPT_SUPREMA
            Else
                g_iFPScannerType = XPressEntry.modBiometrics.FINGERPRINT_TYPE.FPT_UNKNOWN
            End If


            If cSupremaScanner IsNot Nothing Then
                cSupremaScanner.Timeout = 10000
                cSupremaScanner.Brightness = 130
                cSupremaScanner.Sensitivity = 4
                cSupremaScanner.DetectCore = False
                cSupremaScanner.nTemplateType = 2003
                cSupremaScanner.TemplateSize = 384
                cSupremaScanner.UseSIF = True
                ' Each later StartCapturing call delivers its frame through CaptureEvent, which
                ' relays it to the delegate stored above.
                AddHandler cSupremaScanner.CaptureEvent, New UFS_CAPTURE_PROC(AddressOf CaptureEvent)

                bSupremaScannerOK = True
            Else
                bSupremaScannerOK = False
            End If
            If bSupremaScannerOK Then
                Try
                    ' The matcher mirrors the scanner's template type and SIF setting. A failure
                    ' here shows a message and makes the open return False even though the scanner
                    ' was set up.
                    cSupremaMatcher = New UFMatcher
                    cSupremaMatcher.nTemplateType = 2003
                    cSupremaMatcher.SecurityLevel = 2
                    cSupremaMatcher.UseSIF = True
                    bOK = True
                Catch ex As Exception
                    MsgBox("Error Opening Suprema Matcher: " & ex.Message)
                    bOK = False
                End Try

            End If

        End If

        Return bOK

    End Function

    ''' <summary>
    ''' Branches on the type left by the last open. Only Morpho is disposed and cleared; every other
    ''' type, FPT_UNKNOWN included, goes through the Suprema manager's Uninit.
    ''' </summary>
    Public Sub CloseFingerprintScanner()
        If g_iFPScannerType = XPressEntry.modBiometrics.FINGERPRINT_TYPE.FPT_MORPHO Then
            If objMorphoSmartDevice IsNot Nothing Then
                objMorphoSmartDevice.Dispose()
                objMorphoSmartDevice = Nothing
            End If
        Else
            If m_ScannerManager IsNot Nothing Then
                m_ScannerManager.Uninit()
            End If
        End If
    End Sub

    Public Sub CaptureEvent(ByVal sender As Object, ByVal e As UFScannerCaptureEventArgs)
        If RaiseFingerprintCaptureEvent IsNot Nothing Then
            RaiseFingerprintCaptureEvent.Invoke(sender, e.ImageFrame)
        End If
    End Sub

    ''' <summary>
    ''' For Suprema this only starts a capture and then falls through to the final return, so the
    ''' caller gets RET_ERROR and the frame arrives through CaptureEvent. serr is never written.
    ''' </summary>
    Public Function FP_LiveVerify(ByRef picbox As PictureBox, ByVal baTemplate As Byte(), ByRef serr As String) As RET_VALUE
        If g_iFPScannerType = XPressEntry.modBiometrics.FINGERPRINT_TYPE.FPT_SUPREMA Then
            cSupremaScanner.StartCapturing()
        Else
            objMorphoSmartDevice.SetDisplayHandle(picbox.Handle)
            Dim vr As VerifyResult
            vr = objMorphoSmartDevice.CaptureVerify(baTemplate)
            If vr.Status = ErrorCodes.MORPHO_OK Then
                ' The match counts only when the score is above 5000: a score of 5001 gives
                ' RET_SUCCESS, while 5000 gives RET_FAILURE.
                If vr.AuthenticationScore > 5000 Then
                    Return RET_VALUE.RET_SUCCESS
                Else
                    Return RET_VALUE.RET_FAILURE
                End If
            Else
                Return RET_VALUE.RET_ERROR
            End If

        End If

        Return RET_VALUE.RET_ERROR

    End Function

    ''' <summary>
    ''' On Suprema this starts a capture and reports success at once, leaving baTemplate unchanged.
    ''' The Morpho branch also returns RET_SUCCESS when the enroll status is not MORPHO_OK, with
    ''' baTemplate untouched, so the return value alone does not show whether a template was
    ''' produced.
    ''' </summary>
    Public Function CaptureSingleFingerPrint(ByRef picbox As PictureBox, ByRef baTemplate As Byte(), Optional ByVal iRequiredSuccessfulScans As Integer = 1, Optional iTimeoutSecs As Integer = 10, Optional ByRef sErr As String = "") As RET_VALUE
        Try
            If g_iFPScannerType = XPressEntry.modBiometrics.FINGERPRINT_TYPE.FPT_SUPREMA Then
                cSupremaScanner.StartCapturing()
                Return RET_VALUE.RET_SUCCESS
            Else
                objMorphoSmartDevice.SetDisplayHandle(picbox.Handle)
                Dim er As EnrollmentResult
                er = objMorphoSmartDevice.Enroll
                If er.Status = ErrorCodes.MORPHO_OK Then
                    ' baTemplate ends up as its own array holding a copy of the enrolled template
                    ' bytes, and the first image of the enrollment is drawn into picbox.
                    baTemplate = DirectCast(er.Template.Clone(), Byte())
                    baTemplate = New Byte(er.Template.Length - 1) {}
                    Array.Copy(er.Template, baTemplate, er.Template.Length)

                    Ralvaria.Forms.modImageProcessing.LoadImageIntoPicBox(picbox, ConvertRawMorphoImageToBMP(er.ImageList(0)))
                End If
                Return RET_VALUE.RET_SUCCESS
            End If
        Catch ex As Exception
            ' Exceptions become RET_ERROR with their text in sErr, including the one raised when
            ' no device object was opened.
            sErr = Ralvaria.Utilities.modGeneral.GetExceptionText(ex, 25)
            Return RET_VALUE.RET_ERROR
        End Try
    End Function

    ''' <summary>
    ''' Bitmap.Palette hands back a copy, so the entries are edited in that copy and it is returned
    ''' for the caller to assign. Entry i becomes gray (i, i, i), so pixel value 128 shows as mid
    ''' gray.
    ''' </summary>
    Private Function GetGrayScalePalette() As Imaging.ColorPalette
        Dim tmpImg As New Bitmap(1, 1, PixelFormat.Format8bppIndexed)
        Dim cp As ColorPalette = tmpImg.Palette
        Dim aEntries As Color() = cp.Entries

        For i As Integer = 0 To 255
            aEntries(i) = Color.FromArgb(i, i, i)
        Next
        Return cp
    End Function

    Private Function ConvertRawMorphoImageToBMP(ByVal mi As Morpho.MorphoAcquisition.ImageBuffer) As Image
        ' The bitmap uses one byte per pixel. mi.Image is read as Width bytes per row, row after
        ' row, and the grayscale palette maps each byte to its brightness.
        Dim bmp As New Bitmap(mi.Width, mi.Height, Imaging.PixelFormat.Format8bppIndexed)
        bmp.Palette = GetGrayScalePalette()
        Dim ImageData As BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.WriteOnly, bmp.PixelFormat)
        ' Each row is copied on its own, since a single block copy lines up with the rows only
        ' when the bitmap stride equals Width. An 8bpp stride is Width rounded up to a multiple of 4, so 250 gives 252.
        For iRow As Integer = 0 To mi.Height - 1
            Marshal.Copy(mi.Image, iRow * mi.Width, IntPtr.Add(ImageData.Scan0, iRow * ImageData.Stride), mi.Width)
        Next
        ' UnlockBits must follow LockBits before the bitmap is drawn or handed to the caller.
        bmp.UnlockBits(ImageData)

        Return bmp

    End Function


    Public Sub StopLivecapture()

    End Sub
End Module
