' Stands in for AForge.Video.DirectShow (the video input devices): lists this machine's video devices
' (Linux /sys/class/video4linux: name and device path); their capture modes are not read.
Namespace Global.AForge.Video.DirectShow

    Public Class FilterCategory
        Public Shared ReadOnly VideoInputDevice As New Guid("860BB310-5D01-11D0-BD3B-00A0C911CE86")
    End Class

    Public Class FilterInfo
        Public ReadOnly Name As String
        Public ReadOnly MonikerString As String
        Public Sub New(sName As String, sMoniker As String)
            Name = sName
            MonikerString = sMoniker
        End Sub
    End Class

    Public Class FilterInfoCollection
        Inherits List(Of FilterInfo)
        Public Sub New(gCategory As Guid)
            Const SYS_DIR As String = "/sys/class/video4linux"
            ' Any category other than VideoInputDevice gives an empty list in this stub, unlike
            ' AForge, which lists that category's DirectShow filters with their moniker strings.
            If gCategory <> FilterCategory.VideoInputDevice OrElse Not IO.Directory.Exists(SYS_DIR) Then Return
            For Each sDir As String In IO.Directory.GetDirectories(SYS_DIR).OrderBy(Function(s) s)
                Dim sNameFile As String = IO.Path.Combine(sDir, "name")
                Dim sName As String = If(IO.File.Exists(sNameFile), IO.File.ReadAllText(sNameFile).Trim(), IO.Path.GetFileName(sDir))
                Add(New FilterInfo(sName, "/dev/" & IO.Path.GetFileName(sDir)))
            Next
        End Sub
    End Class

    Public Class VideoCapabilities
        Public FrameSize As Size
        Public AverageFrameRate As Integer
    End Class

    Public Class VideoCaptureDevice
        Public ReadOnly Source As String
        Public ReadOnly VideoCapabilities As VideoCapabilities() = New VideoCapabilities() {}
        Public Sub New(sMoniker As String)
            Source = sMoniker
        End Sub
    End Class
End Namespace
