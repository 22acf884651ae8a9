/*
 * Resolves where a registered component lives on disk and reads that file's version. A caller
 * fills Name, ProgId, Type and, for some types, FileName or TypeLibId, then calls ReadKey. ReadKey
 * picks its registry lookups by Type, stores ClsId, TypeLibId and Path, and finally passes Path to
 * getVersion for Version and Description. lookupSubKeyValue serves the API types by searching a
 * type library key's subtree. Exceptions are caught and shown in message boxes, so callers see
 * only ReadKey's return code.
 */
using System;
using System.Windows.Forms;
using Microsoft.Win32;

namespace CPVersionChecker
{
    /// <summary>
    /// Summary description for CPReference.
    /// </summary>
    public class CPReference
    {
        public string Name;
        public string Type;
        public string ProgId;
        public string ClsId;
        public string TypeLibId;
        public string Path;
        public string FileName;
        public string Version;
        public string Description;
        public bool Compatible;
        public string ErrorMessage;
        /// <summary>
        /// Holds the CurVer default value read for the SYS.ADO and SYS.XML types; ReadKey also
        /// copies it into ProgId.
        /// </summary>
        private string curVersion;
        public CPReference(string name)
            : this(name, string.Empty)
        {
        }

        /// <summary>
        /// Every string field except Name and ProgId starts empty rather than null, so ReadKey's
        /// length checks and concatenations work on a fresh instance.
        /// </summary>
        public CPReference(string name, string progId)
        {
            this.Name = name;
            this.ProgId = progId;
            this.Type = string.Empty;
            this.ClsId = string.Empty;
            this.TypeLibId = string.Empty;
            this.Path = string.Empty;
            this.FileName = string.Empty;
            this.Version = string.Empty;
            this.Description = string.Empty;
            this.Compatible = false;
            this.ErrorMessage = string.Empty;
        }

        /// <summary>
        /// Returns 0 when the lookups ran, even if nothing was found (Path and Version then stay
        /// empty). Returns -7 when Name or ProgId is null or empty, and -1 after showing the
        /// message of any exception. Type is matched ignoring case, and an unrecognised Type does
        /// no lookup but still returns 0. The API types also need a non-empty ProgId to pass the
        /// first check, although they read only TypeLibId.
        /// </summary>
        public int ReadKey()
        {
            int rtn;
            try
            {
                if (this.Name != null && this.Name.Length > 0 && this.ProgId != null && this.ProgId.Length > 0)
                {
                    RegistryKey currentKey = Registry.ClassesRoot;
                    RegistryKey subKey;
                    string subKeyName;

                    switch (this.Type.ToUpper())
                    {
                        case "SYS.ADO":
                        case "SYS.XML":
                            // The CLSID is read from the unversioned ProgId key before CurVer
                            // replaces ProgId. Reordering these two blocks would look up the CLSID
                            // under the versioned name instead.
                            subKeyName = this.ProgId + "\\CLSID";
                            using (subKey = currentKey.OpenSubKey(subKeyName))
                            {
                                if (subKey != null)
                                {
                                    this.ClsId = subKey.GetValue("").ToString();
                                }
                            }

                            subKeyName = this.ProgId + "\\CurVer";
                            using (subKey = currentKey.OpenSubKey(subKeyName))
                            {
                                if (subKey != null)
                                {
                                    this.curVersion = subKey.GetValue("").ToString();
                                    // From here on, ProgId holds the versioned name that the
                                    // caller displays. For example, X.Y becomes X.Y.3 if its
                                    // CurVer key says so.
                                    this.ProgId = this.curVersion;
                                }
                            }
                            if (this.ClsId != null && this.ClsId.Length > 0)
                            {
                                // The default value of InprocServer32 is the in-process server's
                                // file path, and it becomes Path.
                                using (subKey = currentKey.OpenSubKey("CLSID").OpenSubKey(this.ClsId).OpenSubKey("InprocServer32"))
                                {
                                    if (subKey != null)
                                    {
                                        this.Path = subKey.GetValue("").ToString();
                                    }
                                }
                            }
                            break;
                        case "SYS.WSE":
                            RegistryKey HKLM = Registry.LocalMachine;
                            // For SYS.WSE, ProgId names an AssemblyFolders entry under HKLM whose
                            // default value is a folder. FileName is appended with no separator,
                            // so Path is a usable file path only if that folder value ends with
                            // one.
                            subKeyName = "SOFTWARE\\Microsoft\\.NETFramework\\AssemblyFolders\\" + this.ProgId;
                            using (subKey = HKLM.OpenSubKey(subKeyName))
                            {
                                if (subKey != null)
                                {
                                    this.Path = subKey.GetValue("").ToString() + FileName;
                                }
                            }
                            break;
                        case "COM":
                            subKeyName = this.ProgId + "\\CLSID";
                            using (subKey = currentKey.OpenSubKey(subKeyName))
                            {
                                if (subKey != null)
                                {
                                    this.ClsId = subKey.GetValue("").ToString();
                                }
                            }
                            if (this.ClsId != null && this.ClsId.Length > 0)
                            {
                                using (subKey = currentKey.OpenSubKey("CLSID").OpenSubKey(this.ClsId).OpenSubKey("InprocServer32"))
                                {
                                    if (subKey != null)
                                    {
                                        this.Path = subKey.GetValue("").ToString();
                                    }
                                }
                                // COM entries also record the type library GUID stored under the
                                // class's TypeLib subkey.
                                using (subKey = currentKey.OpenSubKey("CLSID").OpenSubKey(this.ClsId).OpenSubKey("TypeLib"))
                                {
                                    if (subKey != null)
                                    {
                                        this.TypeLibId = subKey.GetValue("").ToString();
                                    }
                                }
                            }
                            break;
                        case "INTEROP":
                            subKeyName = this.ProgId + "\\CLSID";

                            using (subKey = currentKey.OpenSubKey(subKeyName))
                            {
                                if (subKey != null)
                                {
                                    this.ClsId = subKey.GetValue("").ToString();
                                }
                            }

                            if (this.ClsId != null && this.ClsId.Length > 0)
                            {
                                using (subKey = currentKey.OpenSubKey("CLSID").OpenSubKey(this.ClsId).OpenSubKey("InprocServer32"))
                                {
                                    if (subKey != null)
                                    {
                                        // Interop entries take the CodeBase value as their path,
                                        // not the default value.
                                        this.Path = subKey.GetValue("CodeBase").ToString();
                                    }
                                }
                            }
                            break;
                        case "API":
                        case "API2":
                            // TypeLibId, set by the caller, selects the TypeLib\{id} key. The
                            // first subkey named win32 anywhere beneath it supplies the path,
                            // because type libraries keep that subkey under their version and
                            // locale subkeys.
                            subKeyName = @"TypeLib\" + this.TypeLibId;

                            using (subKey = currentKey.OpenSubKey(subKeyName))
                            {
                                if (subKey != null)
                                {
                                    this.Path = lookupSubKeyValue(subKey, @"win32", "");
                                    // A path naming a .tlb is turned into a .dll at the same
                                    // location, e.g. C:\x\lib.tlb becomes C:\x\lib.dll. The
                                    // IndexOf > 1 test requires the extension to appear beyond the
                                    // first two characters, and Replace changes every occurrence.
                                    if (this.Path.IndexOf(".tlb") > 1)
                                    {
                                        this.Path = this.Path.Replace(".tlb", ".dll");
                                    }
                                }
                            }
                            break;
                    }

                    // The version lookup runs only if some branch produced a path. A null
                    // FileDescription leaves Description unchanged.
                    if (this.Path != null && this.Path.Length > 0)
                    {
                        string fileDesc;
                        this.Version = getVersion(this.Path, out fileDesc);
                        if (fileDesc != null)
                        {
                            this.Description = fileDesc;
                        }
                    }
                    rtn = 0;
                }
                else
                {
                    rtn = -7;
                }
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show(ex.Message);
                rtn = -1;
            }
            return rtn;
        }

        /// <summary>
        /// Returns FileVersion, and sets desc to FileDescription, only when a version string is
        /// present. An empty path, a file without a version, or a failure (shown in a message box)
        /// yields empty strings.
        /// </summary>
        private string getVersion(string path, out string desc)
        {
            desc = string.Empty;
            try
            {
                if (path.Length > 0)
                {
                    System.Diagnostics.FileVersionInfo verInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(path);
                    if (verInfo.FileVersion.Length > 0)
                    {
                        desc = verInfo.FileDescription;
                        return verInfo.FileVersion;
                    }
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
            return string.Empty;
        }

        /// <summary>
        /// Searches depth first, in the order GetSubKeyNames returns, for a subkey whose name
        /// equals subKeyName ignoring case. It returns that subkey's valueName value as a string,
        /// where "" names the default value. The first matching key ends the search. A non-matching
        /// key is searched recursively, and the loop stops there only if that branch returned
        /// non-empty text. Exceptions are shown, and whatever rtn holds at that point is returned.
        /// </summary>
        private string lookupSubKeyValue(RegistryKey regKey, string subKeyName, string valueName)
        {
            string rtn = string.Empty;
            try
            {
                if (regKey != null && regKey.SubKeyCount > 0 && subKeyName.Length > 0)
                {
                    string[] subKeyList = regKey.GetSubKeyNames();
                    foreach (string subKeyEntry  in subKeyList)
                    {
                        using (RegistryKey subKey = regKey.OpenSubKey(subKeyEntry))
                        {
                            if (subKeyEntry.ToLower() == subKeyName.ToLower())
                            {
                                rtn= subKey.GetValue(valueName).ToString();
                                break;
                            }
                            else
                            {
                                rtn = lookupSubKeyValue(subKey, subKeyName, valueName);
                                if (rtn != string.Empty) break;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
            return rtn;
        }
    }
}
