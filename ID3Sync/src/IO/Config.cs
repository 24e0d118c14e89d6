/*
 * Keeps application settings and a filename replace list in two lazily loaded static Hashtables,
 * mirrored from subkeys of the current user's registry hive. The getters and SetValue load the
 * settings on first use, and the typed getters fall back to hard-coded defaults when a name is
 * absent. SaveConfig writes every cached entry back; the replace list is only ever read. Once
 * CleanRegistry succeeds, a shared flag makes every later load and save skip the registry, so
 * loads yield empty tables and the defaults apply.
 */
using System;
using System.Collections;
using Microsoft.Win32;

namespace ID3Sync.IO {
    /// <summary>
    /// Stores the application settings and the filename replace list in the registry of the current user.
    /// </summary>
    public sealed class Config {
        #region Private Variables
        /// <summary>
        /// Subkey under HKEY_CURRENT_USER; the replace list lives in a child subkey of it.
        /// </summary>
        private static string key = "Software\\ID3-Sync";
        private static string replaceKey = key + "\\FilenameReplaceList";

        private static Hashtable config;
        private static Hashtable replaceList;
        /// <summary>
        /// Set only by a successful CleanRegistry and never reset, so registry access stays off for
        /// the rest of the process.
        /// </summary>
        private static bool killReg;
        #endregion

        private Config() {
        }

        #region Loading and Saving
        /// <summary>
        /// Reuses the existing table and clears it, so a reload drops cached values that are not in
        /// the registry.
        /// </summary>
        public static void LoadConfig() {
            if (config == null) config = new Hashtable();
            config.Clear();

            if (!killReg) {
                // CreateSubKey opens the key and creates it if missing, so the first run reads an
                // empty key instead of failing.
                RegistryKey regKey = Registry.CurrentUser.CreateSubKey(key);
                string[] names = regKey.GetValueNames();
                foreach (string name in names) config.Add(name, regKey.GetValue(name));
                regKey.Close();
            }
        }

        public static void LoadReplaceList() {
            if (replaceList == null) replaceList = new Hashtable();
            replaceList.Clear();

            if (!killReg) {
                RegistryKey regKey = Registry.CurrentUser.CreateSubKey(replaceKey);
                string[] names = regKey.GetValueNames();
                foreach (string name in names) replaceList.Add(name, regKey.GetValue(name));
                regKey.Close();
            }
        }

        /// <summary>
        /// Does nothing if the settings were never loaded or set. It only writes, so names removed
        /// from the table are not deleted from the registry.
        /// </summary>
        public static void SaveConfig() {
            if (config == null) return;

            if (!killReg) {
                RegistryKey regKey = Registry.CurrentUser.CreateSubKey(key);
                // SetValue picks the registry type from the object, so the 1 or 0 stored by
                // SetBool becomes a DWORD that reads back as an int for the casts in GetBool and
                // GetInt.
                foreach (string name in config.Keys) regKey.SetValue(name, config[name]);
                regKey.Close();
            }
        }
        #endregion

        #region Values
        /// <summary>
        /// Replaces every string of the replace list found in <c>input</c> with its replacement.
        /// </summary>
        public static string ReplaceIllegalStrings(string input) {
            if (replaceList == null) LoadReplaceList();

            // Each pair is applied to the running result in Hashtable order, so text inserted by
            // one replacement can be changed by a later key. For example, a pair mapping "?" to ""
            // turns "Why?" into "Why".
            foreach (string s in replaceList.Keys) input = input.Replace(s, (string)replaceList[s]);
            return input;
        }

        public static void SetValue(string key, object value) {
            if (config == null) LoadConfig();

            // Changes only the in-memory table; nothing reaches the registry until SaveConfig.
            if (config.ContainsKey(key)) config[key] = value;
            else config.Add(key, value);
        }

        public static void SetBool(string key, bool value) {
            SetValue(key, value ? 1 : 0);
        }

        public static bool GetBool(string key) {
            if (config == null) LoadConfig();
            // Any non-zero int counts as true; a stored value that is not a boxed int makes the
            // cast throw InvalidCastException.
            if (config.ContainsKey(key)) return (int)config[key] != 0;

            // defaults
            if (key == "fading") return true;
            if (key == "style") return true;
            if (key == "askAppend") return true;
            if (key == "saveOnExit") return true;
            if (key == "directxPlayback") return true;
            if (key == "renameFiles") return true;
            if (key == "localFreeDB") return false;
            if (key == "capitalize") return true;
            if (key == "fixWhitespace") return true;
            if (key == "scripting") return true;
            if (key == "guessScheme") return true;
            // Names without a stored value or a listed default read as false.
            return false;
        }

        public static int GetInt(string key) {
            if (config == null) LoadConfig();
            if (config.ContainsKey(key)) return (int)config[key];

            // defaults
            if (key == "freeDBMergeFactor") return 1000;
            if (key == "freeDBMinMergeDocs") return 1000;
            if (key == "freeDBDocParts") return 20;
            // Names without a stored value or a listed default read as 0.
            return 0;
        }

        public static string GetString(string key) {
            if (config == null) LoadConfig();
            if (config.ContainsKey(key)) return (string)config[key];

            // defaults
            if (key == "newFilenameScheme0") return "%A - %T";
            // The verbatim backslash is a path separator, so this scheme spans an artist folder,
            // an album folder and the file name.
            if (key == "newFilenameScheme1") return @"%A\%L\%N - %T";
            if (key == "parseFilenameScheme0") return "%A-%T";
            if (key == "parseFilenameScheme1") return @"%A\%L\%N-%T";
            if (key == "parseFilenameScheme2") return "%A-%T-%N-%T";
            if (key == "parseFilenameScheme3") return "%A-%L-%T";
            if (key == "mp3Folder") return @"C:\";
            if (key == "freeDBIndexFolder") return "freedb.index";
            // Unknown names yield an empty string, not null.
            return "";
        }
        #endregion

        /// <summary>
        /// Deletes all settings from the registry and stops further registry access.
        /// </summary>
        public static void CleanRegistry() {
            try {
                // Removes the settings key together with the replace-list child. The cached tables
                // are not cleared, so values stay readable until the next load. If the delete
                // throws, for example because the key is missing, the exception is swallowed and
                // registry access stays enabled.
                Registry.CurrentUser.DeleteSubKeyTree(key);
                killReg = true;
            } catch {
            }
        }
    }
}
