using System;
using System.IO;
using System.Windows.Forms;

namespace SELDARIO
{
    public static class PlatformDetector
    {
        // ---------------------------------------------------------------------
        // Optional, user-maintainable platform strings loaded from SELDARIO.ini.
        // ---------------------------------------------------------------------
        // New device models can be added under existing platform codes without
        // waiting for an update, by listing them in the SELDARIO.ini file under
        //
        //   [Platforms]
        //   Additional_XPT2_platforms = C3333ua
        //   Additional_NCA_platforms  = whatever_new_model
        //
        // ADDITIONAL entries are purely additive. They are ONLY OR'd with the
        // platform tokens hard-coded in this source; they never replace the
        // hard-coded list.
        // ---------------------------------------------------------------------
        private static readonly object _addLock = new object();
        private static bool _additionalLoaded = false;
        private static string _addNca = "";
        private static string _addNca33 = "";
        private static string _addNca34 = "";
        private static string _addNca40 = "";
        private static string _addXpt2 = "";

        /// <summary>Forces the additional platforms to be re-read from SELDARIO.ini
        /// on next use, so an ini edit takes effect without restarting the app.</summary>
        public static void ReloadAdditionalPlatforms()
        {
            lock (_addLock) { _additionalLoaded = false; }
        }

        /// <summary>
        /// Loads the extra model lists once per process, or once after each
        /// ReloadAdditionalPlatforms call. The lock keeps concurrent first callers from loading
        /// twice.
        /// </summary>
        private static void EnsureAdditionalPlatformsLoaded()
        {
            lock (_addLock)
            {
                if (_additionalLoaded) return;
                _additionalLoaded = true;   // also prevents re-entry on first failure

                // These are cleared before reading so a reload drops entries removed from the ini,
                // and a missing or unreadable file leaves every extra list empty.
                _addNca = "";
                _addNca33 = "";
                _addNca34 = "";
                _addNca40 = "";
                _addXpt2 = "";

                try
                {
                    string iniPath = Path.Combine(AppContext.BaseDirectory, "SELDARIO.ini");
                    // A missing ini is not an error. The extras stay empty and the file is not
                    // checked again until a reload.
                    if (!File.Exists(iniPath)) return;

                    IniFile ini = new IniFile(iniPath);
                    _addNca   = ReadAdditional(ini, "NCA");
                    _addNca33 = ReadAdditional(ini, "NCA33");
                    _addNca34 = ReadAdditional(ini, "NCA34");
                    _addNca40 = ReadAdditional(ini, "NCA40");
                    _addXpt2  = ReadAdditional(ini, "XPT2");

                    LogAdditional("NCA", _addNca);
                    LogAdditional("NCA33", _addNca33);
                    LogAdditional("NCA34", _addNca34);
                    LogAdditional("NCA40", _addNca40);
                    LogAdditional("XPT2", _addXpt2);
                }
                catch (Exception ex)
                {
                    // Failures are only logged; detection carries on with the built-in lists.
                    try { Logger.Log("Could not read additional platforms from SELDARIO.ini: " + ex.Message); }
                    catch { }
                }
            }
        }

        private static string ReadAdditional(IniFile ini, string platform)
        {
            // Accept both the underscore style (Additional_XPT2_platforms)
            // and the space style (Additional XPT2_platforms)
            // inside the [Platforms] / [Settings] sections.
            string[] keys = { "Additional_" + platform + "_platforms",
                              "Additional " + platform + "_platforms" };
            // The first non-blank value wins. Platforms is searched before Settings, and the
            // underscore key before the space key.
            string[] sections = { "Platforms", "Settings" };

            foreach (string section in sections)
            {
                foreach (string key in keys)
                {
                    string v = ini.IniReadValue(section, key, 8192);
                    // A value of only spaces counts as absent, so the search moves on.
                    if (!string.IsNullOrEmpty(v) && v.Trim().Length > 0)
                        return v.Trim();
                }
            }
            return "";
        }

        private static void LogAdditional(string platform, string value)
        {
            if (string.IsNullOrEmpty(value)) return;
            try { Logger.Log("Additional " + platform + " platforms from SELDARIO.ini: " + value); }
            catch { }
        }

        // ---------------------------------------------------------------------
        // Case-insensitive substring token check over the built-in platform
        // tokens and the optional Additional_* strings from SELDARIO.ini.
        // ---------------------------------------------------------------------
        private static bool ContainsAnyToken(string html, params string[] tokenLists)
        {
            // Token lists are comma-separated. Matching is by substring, so "MF41" also hits a
            // page naming MF410, and "1533" hits any text containing those digits.
            if (string.IsNullOrEmpty(html)) return false;

            foreach (string list in tokenLists)
            {
                if (string.IsNullOrEmpty(list)) continue;
                foreach (string tok in list.Split(','))
                {
                    string t = tok.Trim();
                    if (t.Length == 0) continue;
                    if (html.IndexOf(t, StringComparison.OrdinalIgnoreCase) >= 0)
                        return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Returns true if the downloaded firmware page contains any
        /// NCA-processed platform token. Additional model names from
        /// SELDARIO.ini are OR'd in (additive only).
        /// </summary>
        public static bool CheckNCAPlatformTypes(string html)
        {
            EnsureAdditionalPlatformsLoaded();

            const string builtin =
                "LBP161,LBP211,LBP214,LBP215,LBP226,LBP228,LBP251,LBP252,LBP253,LBP1238,LBP1440,635C,645C,647C,653C,674C,735C,1127C,C1325,iR1435,iR1643,iR2224,MF41,MF42,MF44,MF51,MF72,MF1238,MF74,1333C,MF1440,MF5900,MF6100,imageFORCE 1440,imageFORCE C1333";

            // The return value comes only from the general list. The sub-platform checks below set
            // CanonPlatform independently of it.
            bool result = ContainsAnyToken(html, builtin, _addNca);

            const string nca33Tokens = "1127C,LBP1238,MF1238,MF440,645C,MF742,MF745,LBP226,LBP227,LBP228,LBP664,iR1643";
            // Order matters here. NCA33 is set first so that a later NCA34 or NCA40 match
            // overrides it. A page with "iR1643i II" matches both "iR1643" and "iR1643i II", so it
            // ends up NCA34.
            if (ContainsAnyToken(html, nca33Tokens, _addNca33))
            {
                Globals.CanonPlatform = "NCA33";
            }

            const string nca34Tokens = "iR1643i II,iR2224,1333C";
            // NCA34 returns before the NCA40 check, so it wins when both match.
            if (ContainsAnyToken(html, nca34Tokens, _addNca34))
            {
                Globals.CanonPlatform = "NCA34";
                return result;
            }

            const string nca40Tokens = "LBP1440,MF1440,imageFORCE 1440,imageFORCE C1333,LBP647C,LBP674C";
            if (ContainsAnyToken(html, nca40Tokens, _addNca40))
            {
                Globals.CanonPlatform = "NCA40";
                return result;
            }

            // With no sub-platform match, CanonPlatform keeps whatever value it already had.
            return result;
        }

        public static bool CheckXPT2(string html)
        {
            EnsureAdditionalPlatformsLoaded();

            const string builtin =
                "1533,1538,1861,1871,2425,2725,2730,2745,2925,2930,2945,C3326";

            // Unlike the NCA check, this never changes CanonPlatform.
            return ContainsAnyToken(html, builtin, _addXpt2);
        }
    }
}
