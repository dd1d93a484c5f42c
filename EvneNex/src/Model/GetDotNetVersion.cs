/*
 * Reports the installed .NET Framework version, read from the Windows registry under HKLM's NET
 * Framework Setup\NDP key. VersaoDOTNET first takes the greatest version string that
 * GetVersionFromRegistry finds among the NDP subkeys whose names start with "v". When that string
 * compares at or above "4.5", Get45PlusFromRegistry reads the integer Release value under v4\Full
 * in the 32-bit view, and CheckFor45PlusVersion maps it to a version name. That name replaces the
 * first result only when it is not empty. Nothing is cached, so every call reads the registry
 * again.
 */
using Microsoft.Win32;
using System;
namespace EvneNex.Model
{
    public static class GetDotNetVersion
    {
        /// <summary>
        /// Verifica a Versão Framework instalada na máquina
        /// </summary>
        public static string VersaoDOTNET()
        {
            string strVersion = GetVersionFromRegistry();

            // For example, a v4 Version of "4.7.02556" compares above "4.5", so the Release value
            // decides. A Release of 394802 turns the result into "4.6.2".
            if (string.Compare(strVersion, "4.5") >= 0)
            {
                string ver_4_5_plus = Get45PlusFromRegistry();

                if (ver_4_5_plus != "")
                    strVersion = ver_4_5_plus;
            }
            return strVersion;
        }
        #region Private Functions

        /// <summary>
        /// Returns "" when the v4\Full key or its Release value is missing. The Release object is
        /// cast straight to int.
        /// </summary>
        private static string Get45PlusFromRegistry()
        {
            string strVersaoDotNet = "";
            using (RegistryKey ndpKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32).OpenSubKey("SOFTWARE\\Microsoft\\NET Framework Setup\\NDP\\v4\\Full\\"))
            {
                if (ndpKey != null && ndpKey.GetValue("Release") != null)
                {
                    strVersaoDotNet = CheckFor45PlusVersion((int)ndpKey.GetValue("Release"));
                }
            }
            return strVersaoDotNet;
        }

        // Checking the version using >= enables forward compatibility.
        private static string CheckFor45PlusVersion(int releaseKey)
        {
            // The thresholds run from highest to lowest, so the first one met gives the newest
            // name. Reordering them would let lower names shadow higher ones. A key below 378389
            // returns "", which leaves VersaoDOTNET's first result in place.
            if (releaseKey >= 461308)
                return "4.7.1";
            if (releaseKey >= 460798)
                return "4.7";
            if (releaseKey >= 394802)
                return "4.6.2";
            if (releaseKey >= 394254)
                return "4.6.1";
            if (releaseKey >= 393295)
                return "4.6";
            if (releaseKey >= 379893)
                return "4.5.2";
            if (releaseKey >= 378675)
                return "4.5.1";
            if (releaseKey >= 378389)
                return "4.5";

            return "";
        }
        private static string GetVersionFromRegistry()
        {
            string strVersaoDotNet = "";
            // The local machine hive; on Mono the key is absent and no version is listed.
            using (RegistryKey ndpKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\NET Framework Setup\\NDP\\"))
            {
                // If the NDP key cannot be opened, ndpKey is null, and ?. with ?? turns that into
                // an empty loop instead of an exception.
                foreach (string strVersionKeyName in ndpKey?.GetSubKeyNames() ?? new string[0])
                {
                    // Subkeys whose names do not start with "v" are skipped entirely.
                    if (strVersionKeyName.StartsWith("v"))
                    {
                        RegistryKey versionKey = ndpKey.OpenSubKey(strVersionKeyName);
                        string strVersion = (string)versionKey.GetValue("Version", "");
                        string strSP = versionKey.GetValue("SP", "").ToString();
                        string strInstall = versionKey.GetValue("Install", "").ToString();
                        // An entry with no Install value is accepted as a candidate without
                        // further checks.
                        if (strInstall == "")
                        { //no install info, must be later
                            // Keeps whichever string string.Compare ranks higher. An empty
                            // strVersion can never win, because comparing anything with "" never
                            // gives a result below zero.
                            if (string.Compare(strVersaoDotNet, strVersion) < 0)
                                strVersaoDotNet = strVersion;
                        }
                        else
                        {
                            // When Install is present, a top-level entry counts only if SP is
                            // non-empty and Install is exactly "1".
                            if (strSP != "" && strInstall == "1")
                            {
                                if (string.Compare(strVersaoDotNet, strVersion) < 0)
                                    strVersaoDotNet = strVersion;
                            }
                        }
                        // An empty Version means the entry keeps its data in child keys, so each
                        // child is tested with the same rules.
                        if (strVersion == "") //subkeys
                        {
                            foreach (string strSubKeyName in versionKey.GetSubKeyNames())
                            {
                                RegistryKey subKey = versionKey.OpenSubKey(strSubKeyName);
                                strVersion = (string)subKey.GetValue("Version", "");
                                // SP is refreshed only when the child has its own Version.
                                // Otherwise the SP read from the parent carries into the test
                                // below.
                                if (strVersion != "")
                                    strSP = subKey.GetValue("SP", "").ToString();

                                strInstall = subKey.GetValue("Install", "").ToString();
                                if (strInstall == "")
                                { //no install info, must be later
                                    if (string.Compare(strVersaoDotNet, strVersion) < 0)
                                        strVersaoDotNet = strVersion;
                                }
                                else
                                {
                                    if (strSP != "" && strInstall == "1")
                                    {
                                        if (string.Compare(strVersaoDotNet, strVersion) < 0)
                                            strVersaoDotNet = strVersion;
                                    }
                                    else
                                    {
                                        // Unlike the top level, a child with Install "1" but no SP
                                        // is still accepted.
                                        if (strInstall == "1")
                                        {
                                            if (string.Compare(strVersaoDotNet, strVersion) < 0)
                                                strVersaoDotNet = strVersion;
                                        }
                                    }
                                }
                            }
                        }   
                    }
                }
            }
            return strVersaoDotNet;
        }
        #endregion
    }
}
