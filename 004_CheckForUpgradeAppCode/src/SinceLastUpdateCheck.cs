using Microsoft.Win32;
using System;

namespace CheckForUpgrade.AppCode
{
    class SinceLastUpdateCheck
    {
        // Check whether an update check is due by comparing the last check date + days with today's date
        public static class RegistryHelper
        {
            // ------------------ UPDATE CHECK ------------------
            public static bool DoWeNeedToCheckForUpdate()
            {
                if (IsRegistryDateOlderThan(
                        @"Software\ZalteNo\Settings",
                        "LastUpdateCheck",
                        3)) return true;
                else return false;
            }

            // ------------------ SAVE DATE ------------------
            public static void SaveUpdateCheckDate()
            {
                SaveRegistryDate(
                    @"Software\ZalteNo\Settings",
                    "LastUpdateCheck");
            }

            // Returns true if the stored date is OLDER than (or equal) X days ago
            public static bool IsRegistryDateOlderThan(string subKey, string valueName, int days)
            {
                try
                {
                    using (RegistryKey key = Registry.CurrentUser.OpenSubKey(subKey))
                    {
                        if (key == null) return true; // No value → treat as old

                        object value = key.GetValue(valueName);
                        if (value == null) return true; // No value → treat as old

                        DateTime lastDate;
                        if (!DateTime.TryParse(value.ToString(), out lastDate))
                            return true; // Invalid date → treat as old

                        return (DateTime.Now - lastDate).TotalDays >= days;
                    }
                }
                catch
                {
                    // Safe fallback
                    return true;
                }
            }

            // Writes current date into CurrentUser registry under HKEY_CURRENT_USER
            public static bool SaveRegistryDate(string subKey, string valueName)
            {
                try
                {
                    using (RegistryKey key = Registry.CurrentUser.CreateSubKey(subKey))
                    {
                        key.SetValue(valueName, DateTime.Now.ToString("o"), RegistryValueKind.String);
                        // ISO format stored e.g. "2025-11-25T15:42:11.0000000+00:00"
                        return true;
                    }
                }
                catch
                {
                    return false;
                }
            }


        }




    }
}
