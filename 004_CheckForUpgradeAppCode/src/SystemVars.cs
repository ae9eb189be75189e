/*
 * Works out which of three known applications to upgrade and fills public fields with its title,
 * install folder, current version and download URLs. Initialise must run before those fields are
 * read. It takes an application code from the executable's name, or probes per-user registry keys
 * when none is given. A switch on that code then sets the fields and writes the version to
 * Version.txt in the install folder. GetFromRegistry sets AppInstallFolder as a side effect, and
 * the version helpers read files from that folder, so the lookup has to come before them.
 */
using System;
using System.IO;
using System.Linq;
using System.Diagnostics;
using System.Windows.Forms;
using Microsoft.Win32;

namespace CheckForUpgrade.AppCode
{
    class SystemVars
    {
        // Save/Load version to text file in the given folder
        public bool SaveVersion(string folder, string version)
        {
            string errmess = "";
            try
            {
                Directory.CreateDirectory(folder); // Ensure directory exists

                string path = Path.Combine(folder, "Version.txt");
                // Replaces any earlier file; the caller learns only true or false.
                File.WriteAllText(path, version);
                return true;
            }
            catch (Exception ex)
            {
                errmess = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Returns false with version set to empty when the file is missing or unreadable;
        /// otherwise the content is trimmed, which drops the leading space that Initialise stores
        /// in versiontitle.
        /// </summary>
        public bool LoadVersion(string folder, out string version)
        {
            string errmess = "";
            version = "";
            try
            {
                string path = Path.Combine(folder, "Version.txt");

                if (!File.Exists(path))
                {
                    errmess = "Version file not found.";
                    return false;
                }

                version = File.ReadAllText(path).Trim();
                return true;
            }
            catch (Exception ex)
            {
                errmess = ex.Message;
                return false;
            }
        }
        /// <summary>
        /// Returns true only when the code matches one of the three switch cases; otherwise title,
        /// version and URLs keep their defaults. The base URL is joined directly to relative paths,
        /// so a registry override must end with a slash.
        /// </summary>
        public bool Initialise()
        {
            // HKCU Software\ZalteNo\Settings DownloadURL replaces the download host (e.g. a local server)
            string url = (string)Registry.GetValue(@"HKEY_CURRENT_USER\Software\ZalteNo\Settings", "DownloadURL", null) ?? "https://downloads.example/download/A_ZalteNo/";

            //get from exe name
            string appGivenCode = GetApplicationCode();
            bool dev = false;
            // On one specific machine name the code is fixed and dev is set, which makes each case
            // below use a hard-coded install folder.
            if (System.Environment.MachineName == "DEV16")
            {
                appGivenCode = "POSTTRAN50";
                dev = true;
            }

            //e.g. ZalteNo_POSTTRANONLINE.exe
            if (appGivenCode==""){
                // Not provided > find the application
                //--------------
                if (GetFromRegistry("POSTTRANONLINE")) appGivenCode = "POSTTRANONLINE";

                // These checks run in sequence with no early exit, so when several keys exist the
                // last match wins, and AppInstallFolder also comes from that last key.
                if (GetFromRegistry("PostTran50")) appGivenCode = "POSTTRAN50";

                // Sage 200
                if (GetFromRegistry("PostTran200")) appGivenCode = "POSTTRAN200";
            }
            else
            {
                // Provided > find its install folder (registry key names are case-insensitive)
                GetFromRegistry(appGivenCode);
            }


            // Matching is case-sensitive: GetApplicationCode ignores case only for the prefix, so
            // a lower-case suffix such as _posttran50 yields posttran50 and falls through to
            // false.
            switch (appGivenCode)
            {
                case "POSTTRANONLINE":
                    title = "PostTrans for Xero";
                    appID = "PostTranOnline";
                    if (dev) AppInstallFolder = @"C:\Users\devuser\AppData\Local\PostTransOnline";
                    currentVersion = GetFileVersion(AppInstallFolder, "PostTransOnline.dll");
                    versiontitle = " V" + GetFileVersionV(AppInstallFolder, "PostTransOnline.dll");
                    upgradeFileURL_FULL = url + "FULL_ONLINE/PayloadONLINE.zip";
                    upgradeFileURL_BETA = url + "BETA_ONLINE/PayloadONLINE.zip";
                    // Stores text like " V1.5.1"; the result of SaveVersion is ignored, so an
                    // unwritable folder doesn't stop Initialise from returning true.
                    SaveVersion(AppInstallFolder, versiontitle);
                    return true;
                case "POSTTRAN50":
                    title = "PostTrans for Sage 50";
                    appID = "PostTran50";
                    if (dev) AppInstallFolder = @"C:\Users\devuser\AppData\Local\PostTrans for Sage Line 50";
                    currentVersion = GetFileVersion(AppInstallFolder, "PostTrans.dll");
                    versiontitle = " V" + GetFileVersionV(AppInstallFolder, "PostTrans.dll");
                    upgradeFileURL_FULL = url + "FULL_PostTran50/Payload50.zip";
                    upgradeFileURL_BETA = url + "BETA_PostTran50/Payload50.zip";
                    SaveVersion(AppInstallFolder, versiontitle);
                    return true;
                case "POSTTRAN200":
                    title = "PostTrans for Sage 200";
                    appID = "PostTran200";
                    if (dev) AppInstallFolder = @"C:\Users\devuser\AppData\Local\PostTrans for Sage Line 200";
                    currentVersion = GetFileVersion(AppInstallFolder, "PostTrans200.dll");
                    versiontitle = " V" + GetFileVersionV(AppInstallFolder, "PostTrans200.dll");
                    upgradeFileURL_FULL = url + "FULL_PostTran200/Payload200.zip";
                    upgradeFileURL_BETA = url + "BETA_PostTran200/Payload200.zip";
                    SaveVersion(AppInstallFolder, versiontitle);
                    return true;
            }
            return false;
        }

        // e.g. ZalteNo_POSTTRANONLINE.exe
        // Returns "POSTTRANONLINE"
        public static string GetApplicationCode()
        {
            // With the expected prefix followed by _POSTTRAN50, all checks pass and the text after
            // the underscore is returned in its original case; any other shape returns an empty
            // string, which Initialise treats as no code given.
            string exeName = Path.GetFileNameWithoutExtension(Application.ExecutablePath);

            if (!exeName.StartsWith(
                    "ZalteNo",
                    StringComparison.OrdinalIgnoreCase))
            {
                return "";
            }

            // Must be longer than the prefix
            if (exeName.Length == "ZalteNo".Length)
            {
                return "";
            }

            // Must have delimiter
            if (exeName["ZalteNo".Length] != '_')
            {
                return "";
            }

            // Extract figure (skip delimiter)
            return exeName.Substring(
                "ZalteNo".Length + 1
            );
        }

        /// <summary>
        /// Opens HKCU\Software\&lt;code&gt;\Settings and returns true whenever that key exists;
        /// AppInstallFolder becomes its WorkingDirectory value, or an empty string when that value
        /// is absent.
        /// </summary>
        private bool GetFromRegistry(string regCode)
        {
            string def = "";
            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(@"Software\" + regCode + @"\Settings"))
            {
                if (key != null)
                {
                    AppInstallFolder = key.GetValue("WorkingDirectory", def).ToString();
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Filled by Initialise; CodeUpgrader reads AppInstallFolder and the two URLs, so if
        /// Initialise returns false the URLs stay empty.
        /// </summary>
        public string title = "";
        public string versiontitle = "";
        public string appID = "";
        /// <summary>
        /// Encoded as the major part followed by a three-digit minor and a three-digit build, as
        /// built by GetFileVersion.
        /// </summary>
        public int currentVersion = 0;
        public string AppInstallFolder = "";
        public string upgradeFileURL_FULL = "";
        public string upgradeFileURL_BETA = "";
        public string finishTxt = "Please close this window and start using in Excel... Thanks";


        // Returns numeric version like "1005001" (file version 1.5.1)
        private int GetFileVersion(string folder, string filename)
        {
            try
            {
                FileVersionInfo fi = FileVersionInfo.GetVersionInfo(folder + @"\" + filename);
                // Minor and build are each padded to three digits: 1.5.1 → "1"+"005"+"001" =
                // 1005001, and 12.0.34 → 12000034.
                string v = string.Format("{0}{1:000}{2:000}",
                    fi.FileMajorPart,
                    fi.FileMinorPart,
                    fi.FileBuildPart
                );
                // The parse fails when the joined digits exceed the int range, for example with
                // any major part of 2148 or above, and like a missing file it falls to the catch.
                return int.Parse(v);
            }
            catch
            {
                // 1000000 is the value that version 1.0.0 encodes to.
                return 1000000;
            }
        }
        private string GetFileVersionV(string folder, string filename)
        {
            try
            {
                FileVersionInfo fi = FileVersionInfo.GetVersionInfo(folder+ @"\" + filename);
                return string.Format("{0}.{1}.{2}",
                    fi.FileMajorPart,
                    fi.FileMinorPart,
                    fi.FileBuildPart
                );
            }
            catch
            {
                // This text ends up in versiontitle as " VNot found" and is saved to Version.txt
                // like a real version.
                return "Not found";
            }
        }

    }
}
