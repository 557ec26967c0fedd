/*
 * Runs as Windows Installer custom actions that find which data managers an existing install uses,
 * pre-check their feature checkboxes, check the user's choice, and set up Genetec SDK support.
 * GetDataManagersInUse reads plugin folders under TARGETDIR when modifying or when the old build
 * from the uninstall registry entry is at least 6763. Otherwise, or when that read fails, it reads
 * the settings database named in a global INI. It sets the CHECKBOX* properties and VALID, and
 * sets the static bDMSelected flag that CheckDataManagerSelected reads later. GenetecSDKExists
 * fills GENETEC_SDK_DIR from an environment variable, and GenetecSetup uses CustomActionData to
 * copy the SDK DLL and its binding redirect into the install.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Diagnostics;
using Microsoft.Deployment.WindowsInstaller;
using Microsoft.Win32;
using DataManagerBase;
using Ralvaria.Utilities;
using static Ralvaria.DatabaseSync.modDatabase;
using System.Collections;
using XPressEntryDatabaseTool;
using System.Linq;
using System.Xml.Linq;

namespace CustomActionDM
{
    public class CustomActions
    {
        /// <summary>
        /// Compared with the third dot-separated part of the old product's DisplayVersion; for
        /// example "5.2.6800.1" gives 6800, which is at least this value, so the plugin folders are
        /// read instead of the database.
        /// </summary>
        private const int NEW_INSTALL_BUILD_NUMBER = 6763;
        /// <summary>
        /// Shared static state: set to true only by GetDataManagersInUse once it has a list,
        /// including an empty one, and reset to false when that action throws;
        /// CheckDataManagerSelected reads it.
        /// </summary>
        static Boolean bDMSelected = false;

        /// <summary>
        /// Sets VALID from the checkboxes: standalone checked gives "1" and clears every checked
        /// data manager box, the first checked data manager gives "1", and nothing checked gives
        /// "0". On an exception it returns Failure and leaves VALID as it was.
        /// </summary>
        [CustomAction]
        public static ActionResult CheckDataManagerSelected(Session session)
        {
            Boolean bStandaloneSelected = false;
            session.Log("Begin CheckDataManagerSelected");

            //This handles the scenario when the standalone checkbox is pre-selected due to DMs
            //in use, but the user doesn't wish to install any DMs
            if (bDMSelected)
            {
                // When data managers were detected earlier, the selection is accepted as-is, so a
                // pre-checked standalone box can stay alongside no data managers.
                session.Log("DM FOUND IN USE, SKIPPING CHECK");
                session["VALID"] = "1";
                return ActionResult.Success;
            }

            try
            {
                if (session["CHECKBOXSTANDALONE"] == "1")
                {
                    bStandaloneSelected = true;
                    session["VALID"] = "1";
                }

                // The loop keeps going after finding checked boxes while standalone is selected,
                // so that every data manager box gets cleared, not just the first.
                foreach (modDataManagerEnums.DATAMANAGER_TYPE dm in Enum.GetValues(typeof(modDataManagerEnums.DATAMANAGER_TYPE)))
                {
                    // Builds the checkbox property suffix from the enum name; for example
                    // DATA_MANAGER_NAME becomes DATAMANAGERNAME, so the property read is
                    // CHECKBOXDATAMANAGERNAME. GetDataManagersInUse builds the same name.
                    String strDMFormatted = dm.ToString().ToUpper().Replace("_", "").Trim();

                    if (session["CHECKBOX" + strDMFormatted] == "1")
                    {
                        if (bStandaloneSelected)
                        {
                            // Empty string removes property from installer table.
                            session["CHECKBOX" + strDMFormatted] = null;
                        }
                        else
                        {
                            // Returns at the first checked data manager without looking at the
                            // rest; this branch only runs when standalone is not checked.
                            session["VALID"] = "1";
                            return ActionResult.Success;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                session.Log("Exception occurred in CheckDataManagerSelected: " + modGeneral.GetExceptionText(ex, 25));
                return ActionResult.Failure;
            }

            // With standalone checked, VALID was already set to "1" above, so "0" is only written
            // when neither standalone nor any data manager box was checked.
            if (!bStandaloneSelected)
            {
                session["VALID"] = "0";
            }

            return ActionResult.Success;
        }

        /// <summary>
        /// Opens HKLM in the given view and returns the third dot-separated part of DisplayVersion
        /// as an int, or -1 when the key or value is missing or empty. A version with fewer than
        /// three parts, or a non-numeric third part, throws; the caller catches this and returns
        /// -1. OpenSubKey yields null for a missing key, and the using statement accepts null.
        /// </summary>
        private static int GetVersionFromRegistry(Session session, string registryPath, RegistryView registryView)
        {
            using (Microsoft.Win32.RegistryKey localKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, registryView))
            using (Microsoft.Win32.RegistryKey productKey = localKey.OpenSubKey(registryPath))
            {
                if (productKey != null)
                {
                    string version = productKey.GetValue("DisplayVersion") as string ?? null;
                    if (string.IsNullOrEmpty(version))
                    {
                        session.Log("Old version of XPressEntry not found.");
                        return -1;
                    }
                    session.Log($"Old product version: {version}");
                    // Example: "5.2.6800.1" splits into four parts and index 2 gives 6800.
                    return int.Parse(version.Split('.')[2]);
                }
                else
                {
                    session.Log("Registry key not found.");
                    return -1;
                }
            }
        }

        /// <summary>
        /// Gets the old product version from the registry if it exists.
        /// </summary>
        /// <param name="session"></param>
        /// <param name="productCode"></param>
        /// <returns></returns>
        private static int GetOldProductBuildNumberFromRegistry(Session session, string productCode)
        {
            try
            {
                // -1 is the "not found" result throughout, and the caller compares it against the
                // build threshold.
                int productBuildNumber = -1;

                // The product code comes from the OLDPRODUCTFOUND property, which is empty when no
                // earlier product was detected.
                if (string.IsNullOrEmpty(productCode))
                {
                    session.Log("Old product code is null or empty, or cannot be accessed.");
                    return -1;
                }

                // A 64-bit process on a 64-bit OS looks in the 64-bit view first and then in the
                // 32-bit view. In every other case the order is 32-bit first, then 64-bit, because
                // the uninstall entry may sit in either view.
                bool is64BitOperatingSystemAndProcess = Environment.Is64BitOperatingSystem && Environment.Is64BitProcess;
                RegistryView preferredAccessMode = is64BitOperatingSystemAndProcess ?
                    Microsoft.Win32.RegistryView.Registry64 : Microsoft.Win32.RegistryView.Registry32;

                string registryPath = $@"Software\Microsoft\Windows\CurrentVersion\Uninstall\{productCode}";

                // Try preferred access mode first
                productBuildNumber = GetVersionFromRegistry(session, registryPath, preferredAccessMode);

                // If not found, try the opposite access mode
                if (productBuildNumber == -1)
                {
                    RegistryView alternateAccessMode = is64BitOperatingSystemAndProcess ?
                        Microsoft.Win32.RegistryView.Registry32 : Microsoft.Win32.RegistryView.Registry64;

                    productBuildNumber = GetVersionFromRegistry(session, registryPath, alternateAccessMode);
                }

                return productBuildNumber;
            }
            catch (Exception ex)
            {
                session.Log("Exception occurred in GetProductInfoFromRegistry: " + modGeneral.GetExceptionText(ex, 25));
                return -1;
            }
        }

        /// <summary>
        /// Returns null whenever the configured database cannot be read, which tells the caller
        /// "unknown" and is kept apart from an empty list. No session is passed in, so failures
        /// here are not logged.
        /// </summary>
        private static List<modDataManagerEnums.DATAMANAGER_TYPE> GetDataManagersInUseFromDB()
        {
            string strErrMsg = "";
            string strConnString = "";
            int iConnType = -1;
            DB_TYPES eConnType = (DB_TYPES)(-1);
            HashSet<modDataManagerEnums.DATAMANAGER_TYPE> dataManagers = new HashSet<modDataManagerEnums.DATAMANAGER_TYPE>();

            try
            {
                // The global INI folder sits under the common application data folder, for example
                // C:\ProgramData\Ralvaria\XPressEntry\.
                String strGlobalINI_FilePath = $@"{Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)}\Ralvaria\XPressEntry\";
                Hashtable htXPressEntry = modGlobalXPEINI.LoadGlobalINIValuesIntoHT(ref strErrMsg, strGlobalINI_FilePath);

                if (strErrMsg != "") //Potentially fresh install, no old settings existing
                    return null;

                //Since LoadGlobalINIValuesIntoHT can succeed without returning null values, we confirm that all
                //needed data exists and fail if this is not the case
                if (htXPressEntry == null || !htXPressEntry.ContainsKey("ConnectionString") ||
                    !htXPressEntry.ContainsKey("ConnectionType"))
                {
                    return null;
                }
                else
                {
                    strConnString = htXPressEntry["ConnectionString"].ToString();
                    // A non-numeric ConnectionType throws here, and the catch below turns that
                    // into null.
                    iConnType = int.Parse(htXPressEntry["ConnectionType"].ToString());

                    if (string.IsNullOrEmpty(strConnString) || iConnType == -1)
                    {
                        return null;
                    }

                    eConnType = (DB_TYPES)iConnType;

                    // Try to connect for 5 seconds.
                    strConnString = $@"{strConnString}{(strConnString.TrimEnd().EndsWith(";") ? "" : ";")}Connection Timeout=5;";

                    // The ConnectionType number from the INI is cast to DB_TYPES and chooses the
                    // connection type for the settings object.
                    cProgramSettings setPgm = new cProgramSettings(new cDb(strConnString, cDb.GetDbConnNameType(eConnType)));

                    //Most common case for this failure is that XPressEntry has never been fully configured, so 
                    //we need to take the default route here.
                    if (setPgm.DataManagerSettingsList == null)
                    {
                        return null;
                    }

                    foreach (Hashtable htDMSettingRow in setPgm.DataManagerSettingsList)
                    {
                        // Each settings row holds its data manager type in "data_manager_type"; a
                        // value that can't be cast to the enum throws and the whole result becomes
                        // null.
                        modDataManagerEnums.DATAMANAGER_TYPE DataManagerType = (modDataManagerEnums.DATAMANAGER_TYPE)htDMSettingRow["data_manager_type"];

                        // May end up with duplicates from multiple gates (could have 2 readers of same type).
                        // HashSet will not add duplicates.
                        dataManagers.Add(DataManagerType);
                    }
                }
            }
            catch
            {
                return null;
            }

            // The HashSet removes repeats but has no set order, so the list order is not defined.
            return dataManagers.ToList();
        }

        /// <summary>
        /// Maps a plugin folder name to the enum and returns 0 on any failure, which callers treat
        /// as failure. Example: "Data Manager Name Plugin" has "Plugin" at index 18, so the
        /// substring has length 17 ("Data Manager Name"), which becomes DATA_MANAGER_NAME. A name
        /// without "Plugin" after its first character gives a negative length and throws. A name
        /// with no matching enum member makes Enum.Parse throw. Both cases are caught.
        /// </summary>
        private static modDataManagerEnums.DATAMANAGER_TYPE AddDataManagerFromFolder(Session session, String dir)
        {
            try
            {
                DirectoryInfo dirInfo = new DirectoryInfo(dir);
                String strDmName = dirInfo.Name;

                // Turn "Data Manager Name Plugin" to "DATA_MANAGER_NAME"
                String enumName = strDmName.Substring(0, strDmName.IndexOf("Plugin") - 1).ToUpper().Trim().Replace(" ", "_");

                return (modDataManagerEnums.DATAMANAGER_TYPE)Enum.Parse(typeof(modDataManagerEnums.DATAMANAGER_TYPE), enumName);
            }
            catch (Exception ex)
            {
                session.Log("Exception occurred in AddDataManagerFromFolder: " + modGeneral.GetExceptionText(ex, 25));
                return (modDataManagerEnums.DATAMANAGER_TYPE)0;
            }
        }

        /// <summary>
        /// Returns null for "could not tell", which makes the caller fall back to the database, and
        /// an empty list for "confirmed none". A missing DataManagers folder gives an empty list.
        /// An existing folder with no subfolders, or any subfolder whose name doesn't map to the
        /// enum, makes the whole result null.
        /// </summary>
        private static List<modDataManagerEnums.DATAMANAGER_TYPE> GetDataManagersInUseFromFileSystem(Session session)
        {
            List<modDataManagerEnums.DATAMANAGER_TYPE> dataManagers = new List<modDataManagerEnums.DATAMANAGER_TYPE>();

            try
            {
                String strExeLocation = session["TARGETDIR"];
                String strDmFolder = Path.Combine(strExeLocation, "DataManagers");

                if (String.IsNullOrEmpty(strExeLocation))    //Failsafe, shouldn't need for fresh installs, but just in case
                {
                    return null;
                }

                // Success, but no DMs.
                if (!Directory.Exists(strDmFolder))
                {
                    return dataManagers;
                }

                String[] directories = Directory.GetDirectories(strDmFolder);

                if (directories.Length == 0)
                {
                    // Could be a weird install or something where we couldn't find the dm folder
                    return null;
                }

                foreach (String dir in directories)
                {
                    // A single folder that can't be read discards the folders already found,
                    // because partial results would leave some installed data managers unchecked.
                    modDataManagerEnums.DATAMANAGER_TYPE dm = AddDataManagerFromFolder(session, dir);

                    // Couldn't convert dm name to enum
                    if (dm == 0)
                    {
                        return null;
                    }

                    dataManagers.Add(dm);
                }
            }
            catch (Exception ex)
            {
                session.Log("Exception in GetDataManagersInUseFromFileSystem: " + modGeneral.GetExceptionText(ex, 25));
                return null;
            }

            return dataManagers;
        }

        [CustomAction]
        public static ActionResult GetDataManagersInUse(Session session)
        {
            // Fills the data manager checkboxes from what the existing install uses. Example: a
            // new install over build 6800 reads the plugin folders. If DataManagers is missing,
            // the list is empty, so standalone gets checked, bDMSelected becomes true and VALID
            // becomes "1". Over build 6500 the database is read instead.
            session.Log("Begin GetDataManagersInUse");

            try
            {
                // GETDMS is set before any detection, so it is "1" even when detection fails or
                // finds nothing.
                session["GETDMS"] = "1";

                List<modDataManagerEnums.DATAMANAGER_TYPE> dataManagers = null;

                // In maintenance Modify mode the product is already installed at TARGETDIR, so the
                // registry build lookup is skipped and the folders are read directly.
                Boolean changeMode = session["MaintenanceForm_Action"] == "Modify";
                int prevVersionBuild = -1;

                if (!changeMode)
                {
                    // On a fresh install with no old product, this returns -1, which is below the
                    // threshold and leads to the database path.
                    prevVersionBuild = GetOldProductBuildNumberFromRegistry(session, session["OLDPRODUCTFOUND"]);
                }

                // Installs from build 6763 on keep their DMs in the file system, so read them from there
                // when modifying or when the installed build is at least that one.
                Boolean shouldCheckFileSystem = changeMode || prevVersionBuild >= NEW_INSTALL_BUILD_NUMBER;

                if (shouldCheckFileSystem)
                {
                    dataManagers = GetDataManagersInUseFromFileSystem(session);
                }

                // If we were unable to read it from the new structure or did not get any results from the new structure,
                // that means it should be done from the old structure.
                if (!shouldCheckFileSystem || dataManagers == null)
                {
                    dataManagers = GetDataManagersInUseFromDB();
                }

                // When both sources fail, the action still succeeds and leaves the checkboxes,
                // VALID and bDMSelected untouched, so CheckDataManagerSelected runs its normal
                // checks.
                if (dataManagers == null)
                {
                    // Could not read it from the new or the old format. We will just skip this.
                    return ActionResult.Success;
                }

                // Set before the checkboxes are written, so CheckDataManagerSelected later accepts
                // whatever the user leaves selected.
                bDMSelected = true;

                if (dataManagers.Count == 0)
                {
                    session["CHECKBOXSTANDALONE"] = "1";
                }

                foreach (modDataManagerEnums.DATAMANAGER_TYPE dm in dataManagers)
                {
                    String dmCheckboxName = "CHECKBOX" + dm.ToString().ToUpper().Replace("_", "").Trim();

                    session[dmCheckboxName] = "1";
                }

                session["VALID"] = "1";
            }
            catch
            {
                // Checkboxes already written before the exception stay set; only the flag and
                // VALID are reset.
                bDMSelected = false;
                session["VALID"] = "0";
                return ActionResult.Failure;
            }

            return ActionResult.Success;
        }

        [CustomAction]
        public static ActionResult GenetecSetup(Session session)
        {
            // Reads its inputs from CustomActionData, not from session properties. It copies
            // Genetec.Sdk.dll into the Genetec plugin folder and then copies the SDK's Genetec.SDK
            // binding redirect into both XPressEntry config files. Any missing directory, file or
            // binding gives Failure.
            try
            {
                //Retrieve GENETEC_SDK_DIR, XPEDir fron customactionData
                string gscDir = session.CustomActionData["GENETEC_SDK_DIR"];
                string XPEDir = session.CustomActionData["XPEDir"];

                //Check if XPEDir is correctly set.
                if (string.IsNullOrEmpty(XPEDir) || !Directory.Exists(XPEDir))
                {
                    session.Log("TARGETDIR environment variable is not set.");
                    return ActionResult.Failure;
                }

                // Check if Genetec SDK library exists
                string genetecDllPath = Path.Combine(gscDir, "Genetec.Sdk.dll");

                FileVersionInfo sdkDllInfo = FileVersionInfo.GetVersionInfo(genetecDllPath);
                session.Log(
                    $"Found Genetec SDK version: {sdkDllInfo.ProductMajorPart}.{sdkDllInfo.ProductMinorPart}.{sdkDllInfo.ProductBuildPart}.{sdkDllInfo.ProductPrivatePart}");

                if (!File.Exists(genetecDllPath))
                {
                    session.Log($"Genetec.Sdk.dll not found in directory: {gscDir}. Please validate Genetec SDK installation.");
                    return ActionResult.Failure;
                }

                //Copy from Genetec SDK dynamic link libraries to XPressEntry plugin folder
                try
                {
                    // The destination is <XPEDir>\DataManagers\Genetec Plugin\Genetec.Sdk.dll, and
                    // any older copy is overwritten. If the plugin folder does not exist,
                    // File.Copy throws and the action fails.
                    string genetecPluginPath = Path.Combine(XPEDir, "DataManagers", "Genetec Plugin", "Genetec.Sdk.dll");
                    File.Copy(genetecDllPath, genetecPluginPath, overwrite: true);
                }
                catch (Exception e)
                {
                    session.Log(e.ToString());
                    return ActionResult.Failure;
                }

                //Locate the config files
                string gscConfigFilePath = Path.Combine(gscDir, "GenetecServerHost.exe.config");
                // XPEServerConfigPath names XPressEntryService.exe.config and XPEHostConfigPath
                // names XPressEntryServer.exe.config; both must already be installed.
                string XPEServerConfigPath = Path.Combine(XPEDir, "XPressEntryService.exe.config");
                string XPEHostConfigPath = Path.Combine(XPEDir, "XPressEntryServer.exe.config");

                if (!File.Exists(gscConfigFilePath))
                {
                    session.Log("Genetec configuration files missing, please validate Genetec SDK installation.");
                    return ActionResult.Failure;
                }

                if (!File.Exists(XPEServerConfigPath) || !File.Exists(XPEHostConfigPath))
                {
                    session.Log("XPressEntry configuration files not installed.");
                    return ActionResult.Failure;
                }

                //Retrieve assembly binding from Genetec Server Host configuration file
                XElement genetecBindingElement = ExtractDependentAssembly(session, gscConfigFilePath);

                //Modify XPressEntry configuration files with assembly binding retrieved
                if (genetecBindingElement != null)
                {
                    // ReplaceDependentAssembly logs its own errors and never throws, so a failed
                    // update of either file still ends in Success.
                    ReplaceDependentAssembly(session, XPEHostConfigPath, genetecBindingElement);
                    ReplaceDependentAssembly(session, XPEServerConfigPath, genetecBindingElement);
                }
                else
                {
                    // Reached when the Genetec config has no Genetec.SDK dependentAssembly or
                    // could not be parsed, since ExtractDependentAssembly returns null in both
                    // cases.
                    session.Log("Genetec configuration files missing, please validate Genetec SDK installation.");
                    return ActionResult.Failure;
                }
            }
            catch (Exception e)
            {
                session.Log(e.Message);
                return ActionResult.Failure;
            }

            return ActionResult.Success;
        }

        [CustomAction]
        public static ActionResult GenetecSDKExists(Session session)
        {
            // Always returns Success and reports through GENETEC_SDK_DIR. That property gets the
            // SDK directory when the variable points to an existing folder holding
            // GenetecServerHost.exe.config; otherwise it gets the literal "false", and the reason
            // is logged.
            var sdkDirVar = "GSC_SDK";
            string sdkDir = null;
            try { sdkDir = Environment.GetEnvironmentVariable(sdkDirVar); } catch(Exception e) { session.Log($"Failed to get environment variable {sdkDirVar} with exception: {e.Message}"); }

            if (sdkDir != null)
            {
                if (Directory.Exists(sdkDir) && File.Exists(Path.Combine(sdkDir, "GenetecServerHost.exe.config")))
                {
                    session["GENETEC_SDK_DIR"] = sdkDir;
                }
                else
                {
                    session["GENETEC_SDK_DIR"] = "false";
                    session.Log($"The environment variable {sdkDirVar} points to an invalid Genetec SDK installation.");
                }
            }
            else
            {
                session["GENETEC_SDK_DIR"] = "false";
                session.Log($"The environment variable {sdkDirVar} does not exist.");
            }

            return ActionResult.Success;
        }

        /// <summary>
        /// Walks configuration/runtime (no namespace) down to assemblyBinding/dependentAssembly in
        /// the asm.v1 namespace. It returns the first entry whose assemblyIdentity name equals
        /// "genetec.sdk" ignoring case, or null. Load or parse errors are logged and give null, and
        /// so does a dependentAssembly without an assemblyIdentity, because the Attribute call on
        /// the missing element throws.
        /// </summary>
        private static XElement ExtractDependentAssembly(Session session, string configFile)
        {
            try
            {
                XDocument doc = XDocument.Load(configFile);

                // Define namespaces
                XNamespace ns = "urn:schemas-microsoft-com:asm.v1";

                // Find the <dependentAssembly> element for "Genetec.SDK"
                var dependentAssembly = doc.Descendants("configuration")
                                           .Descendants("runtime")
                                           .Descendants(ns + "assemblyBinding")
                                           .Descendants(ns + "dependentAssembly")
                                           .FirstOrDefault(d => d.Element(ns + "assemblyIdentity")
                                                                 .Attribute("name")
                                                                 ?.Value.ToLower() == "genetec.sdk");

                return dependentAssembly;
            }
            catch (Exception ex)
            {
                session.Log($"Error reading {configFile}: {ex.Message}");

                return null;
            }
        }

        /// <summary>
        /// Uses the same lookup as ExtractDependentAssembly and swaps the matching entry for the
        /// Genetec one. When the file has no Genetec.SDK entry, nothing is replaced but the file is
        /// still saved. Errors are logged and not rethrown, so the caller cannot see a failure.
        /// </summary>
        private static void ReplaceDependentAssembly(Session session, string configFile, XElement newDependentAssembly)
        {
            try
            {
                XDocument doc = XDocument.Load(configFile);

                // Define namespaces
                XNamespace ns = "urn:schemas-microsoft-com:asm.v1";

                // Find the <dependentAssembly> element for "Genetec.SDK"
                var existingDependentAssembly = doc.Descendants("configuration")
                                                   .Descendants("runtime")
                                                   .Descendants(ns + "assemblyBinding")
                                                   .Descendants(ns + "dependentAssembly")
                                                   .FirstOrDefault(d => d.Element(ns + "assemblyIdentity")
                                                                         .Attribute("name")
                                                                         ?.Value.ToLower() == "genetec.sdk");

                // Replace the <dependentAssembly> element
                existingDependentAssembly?.ReplaceWith(newDependentAssembly);

                // Save the updated configuration file
                doc.Save(configFile);

                session.Log($"Updated {configFile}");
            }
            catch (Exception ex)
            {
                session.Log($"Error updating {configFile}: {ex.Message}");
            }
        }
    }
}
