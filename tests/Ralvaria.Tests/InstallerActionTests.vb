' Runs the installer's custom actions directly, each with a Session built from a dictionary of
' properties, and checks the properties, files, certificate store and registry entries they leave
' behind. Outside tools are replaced by small shell scripts that are put first on PATH with ":" as
' the separator and made executable with chmod, so the tests expect a Unix-like host. Each test
' makes its own temporary folders through NewFolder, and most restore the PATH, current directory
' or environment variable they changed.
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports Microsoft.Deployment.WindowsInstaller
Imports Microsoft.Win32
Imports Xunit

' The installer's custom actions (005, 007, 041), each called with a session made as the installer would hand it.
Public Class InstallerActionTests

    Private Shared Function NewFolder() As String
        ' The "N" format gives 32 hex digits without hyphens, so each call yields a new folder
        ' name under the temp path.
        Dim sDir = Path.Combine(Path.GetTempPath(), "xpe_ca_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        Return sDir
    End Function

    Private Shared Sub RemoveServiceCertificates()
        Dim store As New X509Store(StoreName.My, StoreLocation.LocalMachine)
        store.Open(OpenFlags.ReadWrite)
        ' Matching is on the subject name with validOnly False, so any certificate naming
        ' XPressEntryService is removed, valid or not. Both the certificate test's setup and its
        ' cleanup rely on this.
        For Each c In store.Certificates.Find(X509FindType.FindBySubjectName, "XPressEntryService", False)
            store.Remove(c)
        Next
        store.Close()
    End Sub

    ' The certificate script runs (through the shell's powershell.exe, here a recorder on PATH) only while
    ' LocalMachine\My lacks the service certificate; a missing script fails the action.
    <Fact>
    Public Sub CertificateScriptRunsOnlyWhenTheStoreLacksTheCertificate()
        Dim sXPEDir = NewFolder(), sBin = NewFolder()
        Dim sScript = Path.Combine(sXPEDir, "Scripts\updateXPressEntryServiceCert.ps1")
        Dim session As New Session(New Dictionary(Of String, String) From {{"CustomActionData", "XPEDir=" & sXPEDir}})
        ' The Scripts folder does not exist yet, so this first call covers the missing-script
        ' case.
        Assert.Equal(ActionResult.Failure, CustomActionCertificate.CustomAction.RunCertificateScript(session))

        Directory.CreateDirectory(Path.Combine(sXPEDir, "Scripts"))
        File.WriteAllText(sScript, "")
        Dim sShim = Path.Combine(sBin, "powershell.exe")
        ' The recorder appends its arguments to args.txt in the bin folder, so that file exists
        ' only if the action started powershell.exe.
        File.WriteAllText(sShim, "#!/bin/sh" & vbLf & "echo ""$@"" >> """ & sBin & "/args.txt""" & vbLf)
        Process.Start("chmod", "+x " & sShim).WaitForExit()
        Dim sPath = Environment.GetEnvironmentVariable("PATH")
        ' Putting the bin folder first makes the recorder the first powershell.exe found; the
        ' original PATH is restored in Finally.
        Environment.SetEnvironmentVariable("PATH", sBin & ":" & sPath)
        Try
            RemoveServiceCertificates()
            Assert.Equal(ActionResult.Success, CustomActionCertificate.CustomAction.RunCertificateScript(session))
            ' With the store emptied, the action runs the script once and passes exactly these
            ' arguments.
            Assert.Equal("-ExecutionPolicy Bypass -File " & sScript, File.ReadAllText(Path.Combine(sBin, "args.txt")).Trim())

            ' With the certificate now in the store, args.txt is deleted and must still be absent
            ' after the call, which shows the script was skipped.
            Ralvaria.Certificates.CreateSelfSignedCertificate("XPressEntryService", "SHA256", 2048)
            File.Delete(Path.Combine(sBin, "args.txt"))
            Assert.Equal(ActionResult.Success, CustomActionCertificate.CustomAction.RunCertificateScript(session))
            Assert.False(File.Exists(Path.Combine(sBin, "args.txt")))
        Finally
            Environment.SetEnvironmentVariable("PATH", sPath)
            RemoveServiceCertificates()
        End Try
    End Sub

    ' An install from build 6763 on keeps its data managers as folders: their boxes are ticked, and the
    ' selection check then passes. An older build (registry DisplayVersion) is not read from the folders.
    <Fact>
    Public Sub DataManagersInUseAreTickedFromTheInstallFolders()
        Dim sTarget = NewFolder()
        Directory.CreateDirectory(Path.Combine(sTarget, "DataManagers", "Genetec Plugin"))
        Directory.CreateDirectory(Path.Combine(sTarget, "DataManagers", "Amag Plugin"))
        Dim sProduct = "{" & Guid.NewGuid().ToString().ToUpper() & "}"
        Using key = Registry.LocalMachine.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall\" & sProduct)
            ' Build 6800 is at or past 6763, so the folders under TARGETDIR are read; the later
            ' value 6700 falls below it, and they are not.
            key.SetValue("DisplayVersion", "5.2.6800.0")
        End Using
        ' OLDPRODUCTFOUND carries the product code, which is the key name under Uninstall where
        ' DisplayVersion was written.
        Dim session As New Session(New Dictionary(Of String, String) From {{"TARGETDIR", sTarget}, {"OLDPRODUCTFOUND", sProduct}})
        Assert.Equal(ActionResult.Success, CustomActionDM.CustomActions.GetDataManagersInUse(session))
        Assert.Equal("1", session("CHECKBOXGENETEC"))
        Assert.Equal("1", session("CHECKBOXAMAG"))
        ' VALID is 1 because at least one box was ticked from the folders.
        Assert.Equal("1", session("VALID"))

        Using key = Registry.LocalMachine.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall\" & sProduct)
            key.SetValue("DisplayVersion", "5.2.6700.0")
        End Using
        Dim oldSession As New Session(New Dictionary(Of String, String) From {{"TARGETDIR", sTarget}, {"OLDPRODUCTFOUND", sProduct}})
        CustomActionDM.CustomActions.GetDataManagersInUse(oldSession)
        ' At build 6700 the plug-in folder is ignored, so its box stays empty.
        Assert.Equal("", oldSession("CHECKBOXGENETEC"))
        Registry.LocalMachine.DeleteSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall\" & sProduct)
    End Sub

    ' Standalone clears every ticked integration; with no box ticked the selection is not valid.
    <Fact>
    Public Sub StandaloneClearsTheIntegrationBoxes()
        ' bDMSelected is a private static field, so a value left by an earlier call in the same
        ' process would otherwise carry into this check. It is reset to False first.
        GetType(CustomActionDM.CustomActions).GetField("bDMSelected", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, False)
        Dim session As New Session(New Dictionary(Of String, String) From {{"CHECKBOXSTANDALONE", "1"}, {"CHECKBOXGENETEC", "1"}})
        Assert.Equal(ActionResult.Success, CustomActionDM.CustomActions.CheckDataManagerSelected(session))
        ' With the standalone box ticked, the integration box is cleared and VALID is still 1.
        Assert.Equal("", session("CHECKBOXGENETEC"))
        Assert.Equal("1", session("VALID"))
        Dim none As New Session()
        CustomActionDM.CustomActions.CheckDataManagerSelected(none)
        ' A session with no property set has no box ticked, so VALID is 0.
        Assert.Equal("0", none("VALID"))
    End Sub

    ' The SDK folder named by GSC_SDK gives its DLL and its genetec.sdk binding to the plug-in folder and to both
    ' program config files.
    <Fact>
    Public Sub GenetecSdkIsCopiedAndBoundIntoTheConfigs()
        Dim sSdk = NewFolder(), sXPE = NewFolder()
        Directory.CreateDirectory(Path.Combine(sXPE, "DataManagers", "Genetec Plugin"))
        File.WriteAllText(Path.Combine(sSdk, "Genetec.Sdk.dll"), "sdk")
        ' Template of a config whose {0} is filled with the newVersion of the SDK assembly's
        ' binding redirect.
        Dim sBinding = "<configuration><runtime><assemblyBinding xmlns=""urn:schemas-microsoft-com:asm.v1""><dependentAssembly>" &
            "<assemblyIdentity name=""Genetec.Sdk"" /><bindingRedirect oldVersion=""0.0.0.0-9.9.9.9"" newVersion=""{0}"" />" &
            "</dependentAssembly></assemblyBinding></runtime></configuration>"
        File.WriteAllText(Path.Combine(sSdk, "GenetecServerHost.exe.config"), String.Format(sBinding, "5.12.0.0"))
        For Each sName In {"XPressEntryService.exe.config", "XPressEntryServer.exe.config"}
            File.WriteAllText(Path.Combine(sXPE, sName), String.Format(sBinding, "5.1.0.0"))
        Next
        Environment.SetEnvironmentVariable("GSC_SDK", sSdk)
        Dim session As New Session()
        ' The immediate action reads the folder from the GSC_SDK variable into the property
        ' checked below.
        CustomActionDM.CustomActions.GenetecSDKExists(session)
        Assert.Equal(sSdk, session("GENETEC_SDK_DIR"))

        ' The deferred action gets no properties directly: both folders arrive packed in
        ' CustomActionData as key=value pairs split by semicolons.
        Dim deferred As New Session(New Dictionary(Of String, String) From {{"CustomActionData", "GENETEC_SDK_DIR=" & sSdk & ";XPEDir=" & sXPE}})
        Assert.Equal(ActionResult.Success, CustomActionDM.CustomActions.GenetecSetup(deferred))
        ' The DLL in the plug-in folder holds the text written into the SDK's copy, so it was
        ' copied from there.
        Assert.Equal("sdk", File.ReadAllText(Path.Combine(sXPE, "DataManagers", "Genetec Plugin", "Genetec.Sdk.dll")))
        Assert.Contains("5.12.0.0", File.ReadAllText(Path.Combine(sXPE, "XPressEntryServer.exe.config")))
        Assert.Contains("5.12.0.0", File.ReadAllText(Path.Combine(sXPE, "XPressEntryService.exe.config")))
        ' The variable is cleared so that a later test in the same process does not see the SDK
        ' folder.
        Environment.SetEnvironmentVariable("GSC_SDK", Nothing)
    End Sub

    ' MSMQ: the answer file and the Windows 8 script are written; while no Windows tool can be started, the install
    ' reports Failure.
    <Fact>
    Public Sub MsmqInstallWritesItsFilesAndStopsAtTheWindowsTools()
        Dim sDir = NewFolder(), sOld = Environment.CurrentDirectory
        ' The action writes its answer file and batch script into the current directory, so that
        ' directory is pointed at a fresh folder and restored in the outer Finally.
        Environment.CurrentDirectory = sDir
        Try
            Dim session As New Session()
            ' Neither ocsetup.exe nor sysocmgr.exe is on PATH yet, so no tool can be started; the
            ' result is Failure, and a log line says so.
            Assert.Equal(ActionResult.Failure, InstallMsmq.CustomActionMSMQ.InstallMsmq(session))
            Assert.Contains("MSMQ-Server", File.ReadAllText(Path.Combine(sDir, "MSMQ.xml")))
            Assert.Contains("dism.exe", File.ReadAllText(Path.Combine(sDir, "MSMQWindows8.bat")))
            Assert.Contains(session.LogLines, Function(s) s.StartsWith("Installation of MSMQ failed"))
            ' With the tools there (recorders on PATH), their exit code decides the result.
            Dim sBin = NewFolder(), sPath = Environment.GetEnvironmentVariable("PATH")
            Environment.SetEnvironmentVariable("PATH", sBin & ":" & sPath)
            Try
                ' Each pair is a recorder exit code and the result expected from it: exit 1 gives
                ' Failure, and exit 0 gives Success.
                For Each t In {Tuple.Create(1, ActionResult.Failure), Tuple.Create(0, ActionResult.Success)}
                    ' Both tools get the same exit code, so the expected result holds whichever
                    ' one the action starts.
                    For Each sTool In {"ocsetup.exe", "sysocmgr.exe"}
                        File.WriteAllText(Path.Combine(sBin, sTool), "#!/bin/sh" & vbLf & "exit " & t.Item1 & vbLf)
                        Process.Start("chmod", "+x " & Path.Combine(sBin, sTool)).WaitForExit()
                    Next
                    Assert.Equal(t.Item2, InstallMsmq.CustomActionMSMQ.InstallMsmq(New Session()))
                Next
            Finally
                Environment.SetEnvironmentVariable("PATH", sPath)
            End Try
        Finally
            Environment.CurrentDirectory = sOld
        End Try
    End Sub

End Class
