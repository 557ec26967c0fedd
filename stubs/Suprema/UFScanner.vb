' Stands in for the Suprema fingerprint scanner SDK (Suprema.UFScanner: UFScannerManager, UFScanner, UFMatcher):
' the scanners are found through the vendor's USB driver, which this machine has not, so Init finds none;
' the matcher compares templates byte for byte.
Namespace Global.Suprema

    Public Enum UFS_STATUS
        OK = 0
        [ERROR] = -1
        NO_SCANNER = -101
    End Enum

    Public Enum UFM_STATUS
        OK = 0
        [ERROR] = -1
        ERR_INVALID_PARAMETERS = -211
    End Enum

    Public Class UFScannerCaptureEventArgs
        Inherits EventArgs
        Public ImageFrame As Bitmap
    End Class

    Public Delegate Sub UFS_CAPTURE_PROC(sender As Object, e As UFScannerCaptureEventArgs)

    Public Class UFScanner
        Public Timeout As Integer
        Public Brightness As Integer
        Public Sensitivity As Integer
        Public DetectCore As Boolean
        Public nTemplateType As Integer
        Public TemplateSize As Integer
        Public UseSIF As Boolean
        ''' <summary>
        ''' Never raised in this stub, since no capture ever starts.
        ''' </summary>
        Public Event CaptureEvent As UFS_CAPTURE_PROC
        Private m_bmCapture As Bitmap

        Public Shared Sub GetErrorString(status As Integer, ByRef sErr As String)
            sErr = [Enum].GetName(GetType(UFS_STATUS), status)
            If sErr Is Nothing Then sErr = [Enum].GetName(GetType(UFM_STATUS), status)
            If sErr Is Nothing Then sErr = "Error " & status
        End Sub

        Public Function StartCapturing() As UFS_STATUS
            Return UFS_STATUS.NO_SCANNER
        End Function

        Public Function CaptureSingleImage() As UFS_STATUS
            Return UFS_STATUS.NO_SCANNER
        End Function

        Public Sub ClearCaptureImageBuffer()
            m_bmCapture = Nothing
        End Sub

        Public Function GetCaptureImageBuffer(ByRef bm As Bitmap, ByRef iResolution As Integer) As UFS_STATUS
            bm = m_bmCapture
            iResolution = 500
            Return If(bm Is Nothing, UFS_STATUS.ERROR, UFS_STATUS.OK)
        End Function

        ''' <summary>
        ''' Always fails, with size and quality 0 and the template left as given, where the SDK
        ''' extracts a template from the captured image.
        ''' </summary>
        Public Function Extract(ByRef baTemplate As Byte(), ByRef iSize As Integer, ByRef iQuality As Integer) As UFM_STATUS
            iSize = 0
            iQuality = 0
            Return UFM_STATUS.ERROR
        End Function
    End Class

    Public Class UFScannerManager
        Public ReadOnly Scanners As New List(Of UFScanner)

        Public Sub New(frmOwner As Form)
        End Sub

        Public Function Init() As UFS_STATUS
            Scanners.Clear()
            Return UFS_STATUS.OK
        End Function

        Public Function Uninit() As UFS_STATUS
            Scanners.Clear()
            Return UFS_STATUS.OK
        End Function
    End Class

    Public Class UFMatcher
        Public nTemplateType As Integer
        Public SecurityLevel As Integer
        Public UseSIF As Boolean

        Public Shared Sub GetErrorString(status As Integer, ByRef sErr As String)
            UFScanner.GetErrorString(status, sErr)
        End Sub

        ''' <summary>
        ''' SecurityLevel, nTemplateType and UseSIF play no part in the comparison here.
        ''' </summary>
        Public Function Verify(ba1 As Byte(), iLen1 As Integer, ba2 As Byte(), iLen2 As Integer, ByRef bMatch As Boolean) As UFM_STATUS
            If ba1 Is Nothing OrElse ba2 Is Nothing Then Return UFM_STATUS.ERR_INVALID_PARAMETERS
            bMatch = iLen1 = iLen2 AndAlso ba1.Take(iLen1).SequenceEqual(ba2.Take(iLen2))
            Return UFM_STATUS.OK
        End Function
    End Class
End Namespace
