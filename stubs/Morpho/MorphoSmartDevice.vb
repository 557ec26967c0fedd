' Stands in for the Morpho (IDEMIA) MorphoSmart SDK: MorphoSmartDevice and its results. The sensors are found
' through the vendor's USB driver, which this machine has not: GetConnectedDevices lists none, and a capture
' without an active device reports MORPHOERR_NO_DEVICE.
Namespace Global.Morpho.MorphoAcquisition
    ''' <summary>
    ''' SetActiveDevice throws ArgumentException for every name, because the device list is always
    ''' empty. The Register and Set methods only keep their argument, and no handler is ever
    ''' invoked. A failed result carries score 0, a Nothing template and an empty image list.
    ''' </summary>
    Public Class ImageBuffer
        Public Width As Integer
        Public Height As Integer
        Public Image As Byte()
    End Class
End Namespace

Namespace Global.Morpho.MorphoSmart

    Public Enum ErrorCodes
        MORPHO_OK = 0
        MORPHOERR_NO_DEVICE = -1000
    End Enum

    Public Enum TemplateFormat
        MORPHO_PK_COMP = 0
        MORPHO_PK_MAT = 1
    End Enum

    Public Delegate Sub FingerEventHandler(iFingerPosition As Integer)
    Public Delegate Sub EnrollmentEventHandler(iCaptureIndex As Integer)
    Public Delegate Sub ImageEventHandler(baImage As Byte(), iNbLine As Integer, iNbColumn As Integer, iResolution As Integer)

    Public Class VerifyResult
        Public Status As ErrorCodes
        Public AuthenticationScore As Integer
    End Class

    Public Class EnrollmentResult
        Public Status As ErrorCodes
        Public Template As Byte()
        Public ImageList As New List(Of Morpho.MorphoAcquisition.ImageBuffer)
    End Class

    Public Class MorphoSmartDevice
        Implements IDisposable
        Private m_sDevice As String
        Private m_eFormat As TemplateFormat
        Private m_hDisplay As IntPtr
        Private m_dFinger As FingerEventHandler
        Private m_dEnroll As EnrollmentEventHandler
        Private m_dImage As ImageEventHandler

        Public Function GetConnectedDevices() As String()
            Return New String() {}
        End Function

        Public Sub SetActiveDevice(sDevice As String)
            If Not GetConnectedDevices().Contains(sDevice) Then Throw New ArgumentException("No MorphoSmart device " & sDevice)
            m_sDevice = sDevice
        End Sub

        Public Sub SetTemplateFormat(eFormat As TemplateFormat)
            m_eFormat = eFormat
        End Sub

        Public Sub SetDisplayHandle(h As IntPtr)
            m_hDisplay = h
        End Sub

        Public Sub RegisterFingerEvent(d As FingerEventHandler)
            m_dFinger = d
        End Sub

        Public Sub RegisterEnrollmentEvent(d As EnrollmentEventHandler)
            m_dEnroll = d
        End Sub

        Public Sub RegisterImageEvent(d As ImageEventHandler)
            m_dImage = d
        End Sub

        Public Function CaptureVerify(baTemplate As Byte()) As VerifyResult
            Return New VerifyResult With {.Status = ErrorCodes.MORPHOERR_NO_DEVICE}
        End Function

        Public Function Enroll() As EnrollmentResult
            Return New EnrollmentResult With {.Status = ErrorCodes.MORPHOERR_NO_DEVICE}
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            m_sDevice = Nothing
        End Sub
    End Class
End Namespace
