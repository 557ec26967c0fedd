Imports System.ServiceProcess

Namespace Utilities

    ' The Windows service states (SERVICE_STATUS), NotFound when no such service is installed.
    Public Enum ServiceState
        Unknown = -1
        NotFound = 0
        Stopped = 1
        StartPending = 2
        StopPending = 3
        Running = 4
        ContinuePending = 5
        PausePending = 6
        Paused = 7
    End Enum

    Public Class ServiceInstaller
        Public Shared Function GetServiceStatus(sServiceName As String) As ServiceState
            If Not ServiceIsInstalled(sServiceName) Then Return ServiceState.NotFound
            Try
                Using sc As New ServiceController(sServiceName)
                    Return CType(CInt(sc.Status), ServiceState)
                End Using
            Catch ex As NotImplementedException
                Return MonoServiceState(sServiceName)
            Catch ex As Exception
                Return ServiceState.Unknown
            End Try
        End Function

        Public Shared Function ServiceIsInstalled(sServiceName As String) As Boolean
            Try
                Return ServiceController.GetServices().Any(Function(s) String.Equals(s.ServiceName, sServiceName, StringComparison.OrdinalIgnoreCase))
            Catch ex As NotImplementedException
                Return MonoServiceState(sServiceName) <> ServiceState.NotFound
            Catch ex As Exception
                Return False
            End Try
        End Function

        ' Mono has no service controller (it throws NotImplementedException): a service runs there under
        ' mono-service, whose lock file (/tmp/<name>.lock as its -l: option names it, else /tmp/<name>.exe.lock)
        ' holds the process id of the running service.
        Private Shared Function MonoServiceState(sServiceName As String) As ServiceState
            For Each sLock In {"/tmp/" & sServiceName & ".lock", "/tmp/" & sServiceName & ".exe.lock"}
                If IO.File.Exists(sLock) Then
                    Try
                        Return If(Process.GetProcessById(CInt(IO.File.ReadAllText(sLock).Trim())).HasExited, ServiceState.Stopped, ServiceState.Running)
                    Catch ex As Exception
                        Return ServiceState.Stopped
                    End Try
                End If
            Next
            Return ServiceState.NotFound
        End Function

        Public Shared Sub StartService(sServiceName As String)
            Using sc As New ServiceController(sServiceName)
                sc.Start()
                sc.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(30))
            End Using
        End Sub

        Public Shared Sub StopService(sServiceName As String)
            Using sc As New ServiceController(sServiceName)
                sc.Stop()
                sc.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(30))
            End Using
        End Sub
    End Class

    ''' <summary>The console of a program started by hand: colours by Windows text attribute, and on Windows its window.</summary>
    Public Class ConsoleWindow
        Private Declare Function AllocConsole Lib "kernel32" () As Boolean
        Private Declare Function GetConsoleWindow Lib "kernel32" () As IntPtr
        Private Declare Function ShowWindow Lib "user32" (hWnd As IntPtr, nCmdShow As Integer) As Boolean

        Private Shared ReadOnly Property IsWindows As Boolean
            Get
                Return Environment.OSVersion.Platform = PlatformID.Win32NT
            End Get
        End Property

        ''' <summary>Low four bits: text colour, next four: background (the ConsoleColor numbering).</summary>
        Public Shared Sub SetForegroundColor(iAttribute As Integer)
            Console.ForegroundColor = CType(iAttribute And 15, ConsoleColor)
            Console.BackgroundColor = CType((iAttribute >> 4) And 15, ConsoleColor)
        End Sub

        ''' <summary>Creates the console when needed (bCreate) and sets its size; -1 leaves a size as it is.</summary>
        Public Shared Sub Show(iWidth As Integer, bCreate As Boolean, iBufferHeight As Integer, iHeight As Integer, bMaximize As Boolean)
            If Not IsWindows Then Return
            If GetConsoleWindow() = IntPtr.Zero AndAlso bCreate Then AllocConsole()
            If iBufferHeight > 0 Then Console.BufferHeight = iBufferHeight
            If iWidth > 0 Then Console.WindowWidth = iWidth
            If iHeight > 0 Then Console.WindowHeight = iHeight
            ShowWindow(GetConsoleWindow(), If(bMaximize, 3, 5))
        End Sub

        Public Shared Sub Hide()
            If IsWindows Then ShowWindow(GetConsoleWindow(), 0)
        End Sub
    End Class

End Namespace
