Namespace Utilities

    Public Module modCommandLine

        ''' <summary>
        ''' Runs "sExe sArgs" through the system shell (so redirections such as "&lt; file" work) in sWorkingDir,
        ''' waits for it and returns its exit code; what it wrote to standard error goes to sErrors.
        ''' </summary>
        Public Function runProcess(sExe As String, sWorkingDir As String, sArgs As String, ByRef sErrors As String) As Integer
            Dim bWindows As Boolean = Environment.OSVersion.Platform = PlatformID.Win32NT
            Dim psi As New ProcessStartInfo(If(bWindows, "cmd.exe", "/bin/sh"), If(bWindows, "/c """, "-c '") & sExe & " " & sArgs & If(bWindows, """", "'")) With {
                .WorkingDirectory = sWorkingDir, .UseShellExecute = False, .RedirectStandardError = True, .CreateNoWindow = True}
            Try
                Using p As Process = Process.Start(psi)
                    sErrors = p.StandardError.ReadToEnd()
                    p.WaitForExit()
                    Return p.ExitCode
                End Using
            Catch ex As Exception
                sErrors = ex.Message
                Return -1
            End Try
        End Function

    End Module

End Namespace
