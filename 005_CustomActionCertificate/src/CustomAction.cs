/*
 * Installer custom action that runs a PowerShell certificate script only when no certificate with
 * a fixed subject name exists in the local machine's personal store. RunCertificateScript reads a
 * folder from the custom action data, checks that the folder and the script under it exist, then
 * asks CertificateExists. If no match is found, RunPowershellCertScript launches the script and
 * logs its output. A missing folder or script, or any exception, yields Failure. An existing
 * certificate yields Success without running anything.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Security.Cryptography.X509Certificates;
using Microsoft.Deployment.WindowsInstaller;

namespace CustomActionCertificate
{
    public class CustomAction
    {
        [CustomAction]
        public static ActionResult RunCertificateScript(Session session)
        {
            try
            {
                string folderPath = session.CustomActionData["XPEDir"];
                string scriptName = @"Scripts\updateXPressEntryServiceCert.ps1";

                if (Directory.Exists(folderPath))
                {
                    string fullScriptPath = Path.Combine(folderPath, scriptName);
                    if (File.Exists(fullScriptPath))
                    {
                        session.Log("Running script: " + fullScriptPath);

                        // The certificate check makes the action idempotent: reinstalling or
                        // repairing skips the script once the certificate is present.
                        if (!CertificateExists())
                        {
                            return RunPowershellCertScript(session, fullScriptPath);
                        }
                        else
                        {
                            return ActionResult.Success;
                        }
                    }
                    else
                    {
                        session.Log("Script not found: " + fullScriptPath);
                        return ActionResult.Failure;
                    }
                }
                else
                {
                    session.Log("Folder not found: " + folderPath);
                    return ActionResult.Failure;
                }
            }
            catch (Exception ex)
            {
                // This also catches failures from CertificateExists, such as being unable to open
                // the machine store, so they end as Failure.
                session.Log("Error running script: " + ex.Message);
                return ActionResult.Failure;
            }
        }

        private static bool CertificateExists()
        {
            // Open the specific store (e.g., LocalMachine\My)
            var store = new X509Store(StoreName.My, StoreLocation.LocalMachine);
            store.Open(OpenFlags.ReadOnly);

            // Search for the certificate by name
            var certName = "XPressEntryService";

            // Find certificates by subject name
            X509Certificate2Collection certs = store.Certificates.Find(
                X509FindType.FindBySubjectName, certName, false);

            // Find has already filled the collection, so closing the store before reading Count
            // does not affect the result.
            store.Close();
            if (certs.Count > 0)
            {
                return true;
            }
            else
            {
                return false;
            }            
        }

        private static ActionResult RunPowershellCertScript(Session session, string pathToScript)
        {
            try
            {
                // The path is quoted so folders containing spaces still reach PowerShell as a
                // single argument.
                string arguments = $"-ExecutionPolicy Bypass -File \"{pathToScript}\"";

                ProcessStartInfo psi = new ProcessStartInfo("powershell.exe", arguments)
                {
                    CreateNoWindow = true,
                    UseShellExecute = false,
                    RedirectStandardOutput = true,
                    RedirectStandardError = true
                };

                using (Process process = new Process())
                {
                    session.Log("Updating XPressEntry Certificate");
                    process.StartInfo = psi;

                    process.Start();
                    // Standard error is drained asynchronously while standard output is read
                    // synchronously, so neither pipe fills up and blocks the child process.
                    var errorsReader = process.StandardError.ReadToEndAsync();
                    string output = process.StandardOutput.ReadToEnd();
                    process.WaitForExit();

                    // Capture errors
                    string errors = errorsReader.Result;

                    if (!string.IsNullOrEmpty(errors))
                    {
                        session.Log($"Error running script: {errors}");
                    }

                    // Log the output as well
                    if (!string.IsNullOrEmpty(output))
                    {
                        session.Log($"Certificate script output: {output}");
                    }

                    // Success is returned whatever the exit code or standard error content; only
                    // an exception during launch or reading produces Failure.
                    return ActionResult.Success;
                }
            }
            catch (Exception ex)
            {
                session.Log($"Fatal error running script: {ex.Message}");
                return ActionResult.Failure;
            }
        }
    }
}
