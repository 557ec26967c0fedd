/*
 * Detects whether MSMQ is present and, if not, enables it from a Windows Installer custom action
 * by launching the operating system's own setup tool. InstallMsmq first writes two helper files
 * into the current directory, then probes for the MSMQ runtime DLL. If the DLL is absent, it picks
 * a branch by OS version: PowerShell from 10.0.10240, a generated DISM batch file from 6.2.9200,
 * sysocmgr with an answer file below major version 6, and two ocsetup runs for versions 6.0 and
 * 6.1. Each branch waits for its tool and turns the exit code into the action result.
 * CustomAction1 only logs and succeeds.
 */
using System;
using System.Diagnostics;
using System.IO;
using Microsoft.Deployment.WindowsInstaller;
using System.Runtime.InteropServices;

namespace InstallMsmq
{
    public class CustomActionMSMQ
    {
        #region MSMQ Check

        /// <summary>
        /// Used only as a presence probe: if Mqrt.dll can be loaded, MSMQ counts as installed, and
        /// the handle is released straight away with FreeLibrary.
        /// </summary>
        [DllImport( "kernel32", EntryPoint = "LoadLibrary" )]
        static extern IntPtr LoadLibrary( string lpFileName );

        [DllImport( "kernel32.dll", SetLastError = true )]
        static extern bool FreeLibrary( IntPtr hModule );

        #endregion

        /// <summary>
        /// Does no work beyond writing a log line, so it always returns Success.
        /// </summary>
        [CustomAction]
        public static ActionResult CustomAction1( Session session )
        {
            session.Log("Begin CustomActionMSMQ");
            return ActionResult.Success;
        }

        [CustomAction]
        public static ActionResult InstallMsmq( Session session )
        {
            // Starts as Failure, and only the already-installed path or a tool that reports
            // success changes it to Success.
            ActionResult result = ActionResult.Failure;
            session.Log("Detecting MSMQ");      

            // Both helper files are written on every call, even when MSMQ is already there. They
            // use relative paths, so they land in the current working directory, which is where
            // the batch launch and ocsetup's /unattendFile argument look for them. An I/O
            // exception here is not caught and ends the action.
            CreateConfigFile();
            CreateWindows8InstallerScript();

            bool alreadyInstalled;
            try
            {
                // Loading succeeds only if Mqrt.dll is found on the DLL search path, which is
                // taken to mean MSMQ is installed.
                var msmq = LoadLibrary( "Mqrt.dll" );
                // A zero handle means the load failed, so installation proceeds.
                if ( msmq == IntPtr.Zero || msmq.ToInt64() == 0 )
                {
                    alreadyInstalled = false;
                }
                else
                {
                    alreadyInstalled = true;
                    session.Log("MSMQ is already installed");      
                    result = ActionResult.Success;
                    FreeLibrary( msmq );
                }
            }
            catch
            {
                // Any exception during the probe is treated as MSMQ being absent, so installation
                // is still attempted.
                session.Log("Error in FreeLibrary");
                alreadyInstalled = false;
            }

            if ( !alreadyInstalled )
            {
                bool isMSMQAddedSuccesfully = false;
                session.Log("Installing MSMQ");
                try
                {
                    // Windows 8 and later
                    Version win8 = new Version( 6, 2, 9200, 0 );

                    // Windows 10
                    Version win10 = new Version(10, 0, 10240, 0);
                    
                    
                    // Every branch below decides from this version. For example, 6.3.9600 falls
                    // below the Windows 10 threshold but meets the Windows 8 one, so it takes the
                    // DISM path. A version of 6.1.7601 has major 6, which is not below 6 but is
                    // below 8, so it takes the ocsetup path.
                    session.Log("OS Version: " + Environment.OSVersion.Version.ToString());


                    // This test must come before the Windows 8 one, because every version that
                    // passes it would also pass the Windows 8 test.
                    if (Environment.OSVersion.Version >= win10 && 
                        Environment.OSVersion.Platform == PlatformID.Win32NT)
                    {
                        session.Log("Windows 10 or 11 detected");
                        // Windows 10 or 11
                        // Use PowerShell to install MSMQ
                        isMSMQAddedSuccesfully = InstallMSMQUsingPowerShell (session); 
                    }
                    else if ( Environment.OSVersion.Platform
                        == PlatformID.Win32NT &&
                        Environment.OSVersion.Version >= win8 )
                    {
                        // Reference: 
                        // https://technet.microsoft.com/en-us/library/Cc708344.aspx#bkmk_Microsoft-Windows-Foundation-Package
                        // and http://www.microsoft.com/en-us/download/details.aspx?id=36316
                        session.Log("Windows 8 or Server 2012 detected");      
                        // Windows 8 and later
                        using ( var proc = new Process() )
                        {
                            session.Log("Installing MSMQ Server");
                            // The batch file is found by its relative name in the working
                            // directory. The runas verb asks the shell to start it elevated.
                            ProcessStartInfo startInfo = new ProcessStartInfo
                                ( "MSMQWindows8.bat" )
                            { Verb = "runas" };
                            proc.StartInfo = startInfo;
                            proc.Start();
                            // Waiting keeps the feature installation inside this action, so later
                            // installer steps run only after the tool has finished. Its exit code
                            // tells whether the feature was enabled; 3010 means it was, pending a
                            // reboot.
                            proc.WaitForExit();
                            isMSMQAddedSuccesfully = proc.ExitCode == 0 || proc.ExitCode == 3010;
                        }
                    }
                    else if ( Environment.OSVersion.Version.Major < 6 )
                    {
                        session.Log("Windows XP or earlier detected");      
                        // WindowsXP or lower OSversions
                        string answerFilePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "MSMQAnswer.ans");
                        // The answer file is written into the system folder and replaces any file
                        // already at that path. It turns on the core and local storage components.
                        using( var sw = new StreamWriter( answerFilePath ) )
                        {
                            sw.WriteLine( "[Version]" );
                            sw.WriteLine( "Signature = \"$Windows NT$\"" );
                            sw.WriteLine( "" );
                            sw.WriteLine( "[Global]" );
                            sw.WriteLine( "FreshMode = Custom" );
                            sw.WriteLine( "MaintenanceMode = RemoveAll" );
                            sw.WriteLine( "UpgradeMode = UpgradeOnly" );
                            sw.WriteLine( "" );
                            sw.WriteLine( "[Components]" );
                            sw.WriteLine( "msmq_Core = ON" );
                            sw.WriteLine( "msmq_LocalStorage = ON" );
                        }

                        using ( var proc = new Process() )
                        {
                            session.Log("Installing MSMQ Container");      
                            // The answer file path is quoted so that spaces in the system folder
                            // path survive as a single argument.
                            ProcessStartInfo startInfo = new ProcessStartInfo
                                ( "sysocmgr.exe", "/i:sysoc.inf /u:\"" + answerFilePath + "\"" );
                            proc.StartInfo = startInfo;
                            proc.Start();
                            proc.WaitForExit();
                            isMSMQAddedSuccesfully = proc.ExitCode == 0 || proc.ExitCode == 3010;
                        }
                    }
                    else if ( Environment.OSVersion.Version.Major < 8 )
                    {
                        session.Log("Windows Vista or Windows 7 detected");      
                        // WindowsVista or Windows7
                        using ( var proc = new Process() )
                        {
                            session.Log("Installing MSMQ Container");      
                            // Container and server are enabled in two separate runs, in that
                            // order, and both read the MSMQ.xml that CreateConfigFile wrote.
                            ProcessStartInfo startInfo = new ProcessStartInfo
                                ( "ocsetup.exe", "MSMQ-Container /unattendFile:MSMQ.xml" )
                            { Verb = "runas" };
                            proc.StartInfo = startInfo;
                            proc.Start();
                            proc.WaitForExit();
                            isMSMQAddedSuccesfully = proc.ExitCode == 0 || proc.ExitCode == 3010;
                        }
                        using ( var proc = new Process() )
                        {
                            session.Log("Installing MSMQ Server");      
                            ProcessStartInfo startInfo = new ProcessStartInfo
                                ( "ocsetup.exe", "MSMQ-Server /unattendFile:MSMQ.xml" )
                            { Verb = "runas" };
                            proc.StartInfo = startInfo;
                            proc.Start();
                            proc.WaitForExit();
                            // The combined result is success only if both the container run and
                            // the server run succeeded.
                            isMSMQAddedSuccesfully = isMSMQAddedSuccesfully && ( proc.ExitCode == 0 || proc.ExitCode == 3010 );
                        }
                    }

                    // Success only when the launched tools reported success; a platform that
                    // matches no branch, a failing tool or an exception leaves Failure.
                    result = isMSMQAddedSuccesfully ? ActionResult.Success : ActionResult.Failure;

                    session.Log("Installation of MSMQ Success: " + isMSMQAddedSuccesfully.ToString());
                }
                catch ( Exception ex )
                {
                    // The exception is swallowed, so result keeps its Failure value and the
                    // installer sees a failed action rather than a crash.
                    session.Log("Installation of MSMQ failed due to " + ex.Message);
                    // Ignore excptions

                }
            }

            return result;
        }

        /// <summary>
        /// Runs a PowerShell command elevated and returns true only on exit code 0. Any exception
        /// is logged and gives false.
        /// </summary>
        private static bool InstallMSMQUsingPowerShell(Session session)
        {
            bool isMSMQAddedSuccessfully = false;
            try
            {
                session.Log("Installing MSMQ using PowerShell");

                // The command enables the feature only when its state is neither Enabled nor
                // EnablePending. As a result, an already enabled feature still gives exit code 0.
                // The -All switch also enables parent features, and -NoRestart suppresses a
                // reboot.
                string arguments = "$feature = Get-WindowsOptionalFeature -Online -FeatureName MSMQ-Server; " +
                                   "if ($feature.State -ne 'Enabled' -and $feature.State -ne 'EnablePending') { " +
                                   "Enable-WindowsOptionalFeature -Online -FeatureName MSMQ-Server -All -NoRestart " +
                                   "}";

                // The script is wrapped in double quotes for -Command and uses only single-quoted
                // strings inside, so the outer quoting stays intact.
                ProcessStartInfo startInfo = new ProcessStartInfo("powershell", "-Command \"" + arguments + "\"")
                {
                    Verb = "runas"
                };

                using (Process proc = new Process())
                {
                    proc.StartInfo = startInfo;
                    // As in the Windows 8 branch, the exit code tells whether the feature was
                    // enabled.
                    proc.Start();
                    proc.WaitForExit();
                    // Unlike the other branches, exit code 3010 is not accepted here.
                    isMSMQAddedSuccessfully = proc.ExitCode == 0;
                }
            }
            catch (Exception ex)
            {
                session.Log("Exception during MSMQ installation: " + ex.Message);
                // Ignore exceptions
            }

            return isMSMQAddedSuccessfully;
        }

        private static void CreateWindows8InstallerScript()
        {
            // Overwrites any existing MSMQWindows8.bat. The SysNative path lets a 32-bit process
            // reach the 64-bit dism.exe instead of being redirected to the 32-bit one.
            StreamWriter writer = new StreamWriter( "MSMQWindows8.bat" );
            // The /all switch makes DISM enable any parent features that MSMQ-Server needs.
            writer.WriteLine( "%WINDIR%\\SysNative\\dism.exe /online /enable-feature /all /featurename:MSMQ-Server" );
            writer.Close();

        }

        private static void CreateConfigFile()
        {
            // Writes the unattend file that ocsetup reads in the Vista/7 branch. It overwrites any
            // existing MSMQ.xml and selects every listed MSMQ feature for a configure action on
            // the named package.
            var writer = new StreamWriter("MSMQ.xml");
            writer.WriteLine( @"<?xml version=""1.0""?>" );
            writer.WriteLine( "" );
            writer.WriteLine( @"<unattend>" );
            writer.WriteLine( "" );
            writer.WriteLine( @"  <servicing>" );
            writer.WriteLine( "" );
            writer.WriteLine( @"    <package action=""configure"">" );
            writer.WriteLine( "" );
            writer.WriteLine( @"<assemblyIdentity name=""Microsoft-Windows-Foundation-Package"" version=""6.0.6000.16386"" language=""neutral"" processorArchitecture=""AMD64"" publicKeyToken=""31bf3856ad364e35"" versionScope=""nonSxS""/>" );
            writer.WriteLine( "" );
            writer.WriteLine( @"      <selection name=""MSMQ-Container"" state=""true""/>" );
            writer.WriteLine( "" );
            writer.WriteLine( @"<selection name=""MSMQ-Server"" state=""true""/>" );
            writer.WriteLine( "" );
            writer.WriteLine( @"<selection name=""MSMQ-Triggers"" state=""true""/>" );
            writer.WriteLine( "" );
            writer.WriteLine( @"<selection name=""MSMQ-DCOMProxy"" state=""true""/>" );
            writer.WriteLine( "" );
            writer.WriteLine( @"<selection name=""MSMQ-Multicast"" state=""true""/>" );
            writer.WriteLine( "" );
            writer.WriteLine( @"<selection name=""MSMQ-ADIntegration"" state=""true""/>" );
            writer.WriteLine( "" );
            writer.WriteLine( @"<selection name=""MSMQ-HTTP"" state=""true""/>" );
            writer.WriteLine( "" );
            writer.WriteLine( @"    </package>" );
            writer.WriteLine( "" );
            writer.WriteLine( @"  </servicing>" );
            writer.WriteLine( "" );
            writer.WriteLine( @"</unattend>" );
            // The file is closed only on this line, so an exception in an earlier write would
            // leave the writer open.
            writer.Close();
           
        }
    }
}
