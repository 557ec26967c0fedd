' Wraps the Suprema UFScanner/UFMatcher SDK for fingerprint capture, template extraction and
' verification, showing the captured image in a PictureBox. Every public function returns
' modFingerprints.RET_VALUE: RET_SUCCESS, RET_FAILURE for a clean non-match, and RET_ERROR for a
' bad SDK status or an exception. On RET_ERROR, sErr receives the SDK error text or the exception
' message. Extract takes no image argument, so template creation works from whatever image the
' scanner currently holds.
Imports Suprema
Imports System.Drawing
Imports System.Reflection

Public Module modSuprema



    ''' <summary>
    ''' The comment gives the decimal value of SUPREMA; ISO_19794_2 is 2002 and ANSI_378 is 2003, so
    ''' the declaration order does not follow the numeric order.
    ''' </summary>
    Public Enum SUPREMA_MINUTIA_FORMATS As Integer

        SUPREMA = &H7D1 '2001
        ANSI_378 = &H7D3
        ISO_19794_2 = &H7D2 'Data Record

    End Enum

    Public Const SUPREMA_MAX_TEMPLATE_SIZE As Integer = 384
    Public Const SUPREMA_MAX_IMAGE_WIDTH As Integer = 640
    Public Const SUPREMA_MAX_IMAGE_HEIGHT As Integer = 640

    Public Function Suprema_FP_CreateTemplate(ByVal cSupremaScanner As UFScanner, ByRef baRet() As Byte, Optional ByRef sErr As String = "") As modFingerprints.RET_VALUE
        Try
            'Normalized minutiae template
            Dim status As UFM_STATUS
            Dim quality As Integer = 0
            Dim image_width As Integer = 0
            Dim image_height As Integer = 0

            ' ReDim with upper bound 384 gives 385 bytes. Extract reports the real template length
            ' through image_width, and Resize trims the array to it, so a 300-byte template leaves
            ' baRet at length 300. The trim runs before the status check, so a failed call still
            ' resizes baRet.
            ReDim baRet(SUPREMA_MAX_TEMPLATE_SIZE)
            status = cSupremaScanner.Extract(baRet, image_width, quality)
            Array.Resize(baRet, image_width)
            If status <> UFM_STATUS.OK Then
                ' GetErrorString fills a preallocated buffer, so sErr is padded to 128 characters
                ' first.
                sErr = New String(" "c, 128)
                UFScanner.GetErrorString(status, sErr)
                sErr = "Error Creating Template: " & sErr
                Return modFingerprints.RET_VALUE.RET_ERROR
            End If
        Catch ex As Exception
            sErr = ex.Message
            Return modFingerprints.RET_VALUE.RET_ERROR
        End Try

        Return modFingerprints.RET_VALUE.RET_SUCCESS
    End Function

    Public Function Suprema_FP_CompareTemplates(ByVal cSupremaMatcher As UFMatcher, ByVal baTemplate1() As Byte, ByVal baTemplate2() As Byte, Optional ByRef sErr As String = "") As modFingerprints.RET_VALUE
        Dim status As UFM_STATUS
        Dim matchResult As Boolean = False

        Try
            ' A Nothing template throws on .Length inside the Try and comes back as RET_ERROR.
            ' Unlike template creation, this error text gets no prefix.
            status = cSupremaMatcher.Verify(baTemplate1, baTemplate1.Length, baTemplate2, baTemplate2.Length, matchResult)
            If status = UFM_STATUS.OK Then
                If matchResult = True Then
                    Return modFingerprints.RET_VALUE.RET_SUCCESS
                Else
                    Return modFingerprints.RET_VALUE.RET_FAILURE
                End If
            Else
                sErr = New String(" "c, 128)
                UFMatcher.GetErrorString(status, sErr)
                Return modFingerprints.RET_VALUE.RET_ERROR
            End If
        Catch ex As Exception
            sErr = ex.Message
            Return modFingerprints.RET_VALUE.RET_ERROR
        End Try
    End Function

    Public Function Suprema_FP_CompareTemplateToList(ByVal cSupremaMatcher As UFMatcher, ByVal baTemplate1() As Byte, ByVal lstbaTemplates As List(Of Byte()), Optional ByRef sErr As String = "") As modFingerprints.RET_VALUE
        Dim status As UFM_STATUS
        Dim matchResult As Boolean = False

        Try
            ' Returns on the first match. Any non-OK status aborts the whole scan with RET_ERROR,
            ' even if a later template would match. An empty list falls through to RET_FAILURE.
            For Each baTemplate2 As Byte() In lstbaTemplates
                status = cSupremaMatcher.Verify(baTemplate1, baTemplate1.Length, baTemplate2, baTemplate2.Length, matchResult)
                If status = UFM_STATUS.OK Then
                    If matchResult Then Return modFingerprints.RET_VALUE.RET_SUCCESS
                Else
                    sErr = New String(" "c, 128)
                    UFMatcher.GetErrorString(status, sErr)
                    Return modFingerprints.RET_VALUE.RET_ERROR
                End If
            Next
            Return modFingerprints.RET_VALUE.RET_FAILURE
        Catch ex As Exception
            sErr = ex.Message
            Return modFingerprints.RET_VALUE.RET_ERROR
        End Try
    End Function

    Public Function Suprema_CaptureSingleFingerPrint(ByVal cSupremaScanner As UFScanner, ByRef picbox As PictureBox, Optional ByVal iRequiredSuccessfulScans As Integer = 1, Optional ByVal iTimeoutSecs As Integer = 10, Optional ByRef sErr As String = "") As modFingerprints.RET_VALUE

        Dim ret As modFingerprints.RET_VALUE = modFingerprints.RET_VALUE.RET_ERROR

        Try
            ' Clearing first keeps GetCaptureImageBuffer from returning an image left over from an
            ' earlier capture.
            cSupremaScanner.ClearCaptureImageBuffer()
            Dim status As UFS_STATUS = cSupremaScanner.CaptureSingleImage()
            If status = UFS_STATUS.OK Then
                Dim bm As Bitmap = Nothing
                Dim rbuffer As Integer
                cSupremaScanner.GetCaptureImageBuffer(bm, rbuffer)

                picbox.Image = bm
                ret = modFingerprints.RET_VALUE.RET_SUCCESS
            Else
                ' sErr is not pre-padded here, unlike the other error paths, and ret keeps its
                ' RET_ERROR default.
                UFScanner.GetErrorString(status, sErr)
            End If
        Catch ex As Exception
            sErr = ex.Message
            Return modFingerprints.RET_VALUE.RET_ERROR
        End Try

        Return ret

    End Function

End Module
