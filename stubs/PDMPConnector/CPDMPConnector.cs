// Stand-in for the suite's PDM vault connector PDMPConnector.CPDMPConnector (ProgId PDMPConnector.CPDMPConnector), which the script
// engines 004, 010, 012, 016, 018 and 020 call. The vault behind it is a folder on this machine (see Vault.cs), its dialogs show nothing:
// each answers from the request and the vault's state.
//
// Vault folder: <PDMPVaultRoot>/<vault name>; PDMPVaultRoot empty = <temp>/PDMPVaults (env PDMPVaultRoot overrides the property);
// vault name = the request's VaultName, else the vault whose folder holds the request's ModelFullName, else PDMPVaultName.
// Made on first use. Properties (xml/Properties.PDMPConnector.xml): PDMPVaultRoot, PDMPVaultName, PDMPVaultUser, PDMPVaultUserFullName,
// PDMPWorkflowStates, PDMPReadOnlyLocalCopies, PDMPSerialNumberFormat, PDMPGenericPlmInterface.
//
// InvokeMethod(doc) reads structure XPlmHeader, field functionmodule (case-insensitive; the singular, _silent, _Bulk and Bulk forms are the same
// module) and does it for each child document; the result's Children stand in the request's order. A child's own field wins, else the
// head's (VariableSet, DictionaryEntries, Version, TargetPath ... may stand on the head). A file is named by FileID (+FolderID) or ModelFullName
// (a path in the vault folder, "\" or "/"); a folder by FolderID, ModelFullName or TargetPath. An unknown FileID throws a COMException with
// HResult 0x80040201; a path that names no vault file gives a child with FileID 0, empty locks, IsLocked False, ResultID 1. InvokeMethod(IParameterList)
// runs the same on a document without children and returns its ParameterList.
// File details (F) = FileID FolderID ModelFullName (as requested, else the local path) Name GetLocalPath mbsPath IsLocked(True/False)
//   LockedByUser LockedOnComputer LockPath mbsLockUser mbsLockComputer mbsLockPath sellarioLock* CurrentVersion mlLatestVersion LatestVersion
//   mlLocalVersion LocalVersion GetLocalVersionNo (-1 = no local copy) CurrentRevision CurrentState moCurrentState ResultID Result.
// Lock: user (connect's User), computer (Dns.GetHostName) and path <VaultFullPath>\ . Batch tables (on the head and on each child):
//   Egflf_GetLocked/GetRetrieved/GetUnprocessed/GetFailed (checkout, get version, local cache), Euflf_GetUnlocked/GetUndoLocked/
//   GetUnprocessed/GetFailed (checkin, undo checkout), Ecsflf_GetChanged/GetUnprocessed/GetFailed (change state); rows: FileID FolderID
//   ModelFullName Name Version Result.
//
// Function modules (child inputs -> child outputs; "head" = fields of the result document itself):
//   connect            head VaultName | ModelFullName -> head Vault VaultName VaultFullPath User UserID UserFullName Computer
//   disconnect         -> head Vault
//   getVaultViews      -> head structure Result (field per vault: name = vault name, value = vault folder)
//   getFileDetails     FileID|ModelFullName [OmitUnknownFileFields: true = no FileID/FolderID/IsLocked for a file not in the vault] -> F
//   getLocalVersions   file -> FileID FolderID ModelFullName mlLocalVersion LocalVersion GetLocalVersionNo LocalRevision mlLatestVersion;
//                      a child that names no file -> one child per vault file with a local copy
//   getFilesInLocalCache  file -> the latest version into the local copy when that differs; F + Egflf_* tables
//   getVariables       file + structure VariableSet (names; none = all) -> FileID FolderID ModelFullName [Configuration] + one field per variable
//   setVariables       file + structure VariableSet (name=value) -> F
//   getFoldersDetails  folder -> FolderID ModelFullName TargetPath Name + structure VariableSet
//   setFoldersVariables  folder + VariableSet -> the same;  addFolders  ModelFullName (path, or relative to the vault folder) -> FolderID ModelFullName
//   getAddFilesDetails ModelFullName TargetPath NewName -> Edmrip_CheckAdd TargetFullName SourceFullName Edmrip_FileName Edmrip_FoundPath
//   addFiles           ModelFullName (source) TargetPath (else the source's vault folder, else the vault root) NewName -> F of the new file
//                      (checked out to the user) + SourceFullName TargetFullName Result "added" ResultID 0 (1 = no source, 2 = already in vault)
//   updateReferences   child = parent file, its Children = referenced files (Quantity, ShowInBOM) -> F + ReferenceCount
//                      (without explicit references, a file's references are read from its plain model file on add and check-in;
//                      a file referenced n times gets Quantity n)
//   getStructures      file, head Level (0 = all) -> F with Children = referenced files (F + Quantity), recursively
//   checkoutFiles      file -> gets the latest version when the local copy is older, locks; F + Egflf_* tables
//   checkinFiles       file locked by the user [Comment] -> new version when the content changed (or none yet), unlocks; F + Euflf_*
//   undoCheckoutFiles  file locked by the user -> local copy back to the latest version (a never checked-in file leaves the vault); F + Euflf_*
//   changeStates       file [State|TargetState|StateName|Transition] -> next workflow state (or the named one); F + Ecsflf_*
//   showHistories      file [Version] -> Version (the user's pick: env PDMP_HISTORY_VERSION, else the named one, else the latest)
//                      + table Versions (Version User Date Comment Revision) + F
//   getVersions        file [Version: 0/empty = latest] [TargetPath: folder to copy to, else the local copy] -> F + Egflf_*
//   getLatestVersions  file [TargetPath] -> the same with the latest version
//   getVersionsContent / getLatestVersionsContent  file [Version] -> one child per item (the file, then its references, recursively):
//                      FileID FolderID ModelFullName Edmrip_FileName Edmrip_FoundPath Edmrip_VersionLocal Edmrip_VersionAttached Edmrip_CheckGet
//   setVersionsContent / setLatestVersionsContent  file + table IEdmRefItems (rows above) -> gets each row with Edmrip_CheckGet; F + Egflf_*
//   showFileCards / showFileProperties  file -> F + Result "OK" (head too);  showFolderCards  folder -> folder fields + Result "OK"
//   browseFile(s)      head ModelFullName | Filter (e.g. "*.zip" or "Zip|*.zip") + folder (FolderID|DefaultFolder|TargetPath, else root)
//                      -> head ModelFullName (+F) of the user's pick (env PDMP_BROWSE_FILE: a vault file's path), else of the named file,
//                      else of the newest matching file; "" when none
//   browseFolder       head FolderID|TargetPath|ModelFullName (else the root) -> head TargetPath FolderID ModelFullName
//   search             head structure Tokens (Edmstok_Recursive), structure SearchParameter (Edmstok_Name pattern, other fields =
//                      variable patterns), DefaultFolder -> one child (F) per hit
//   showSearchTool     -> starts the vault's search tool, Search.exe beside this assembly, with /V:<vault name> (no wait);
//                      head Result "OK" VaultFullPath
//   createSerialNumbers  SerialNumberName -> SerialNumber (PDMPSerialNumberFormat)
//   updateCADBOMs      child = BOM root (ModelFullName), its Children = positions (any fields, recursive) -> FileID BomRowCount ResultID
//   getComputedBoms    file -> F with Children = the stored BOM rows (fields + Level)
//   changeDictionaries child updateDictionary / readTransactionDictionary: DictionaryName DictionaryAction (Update|Read|Delete; default Read)
//                      + structure DictionaryEntries -> ResultID (0, 1 = no such dictionary) DictionaryName + structure DictionaryEntries
//   readTransactionDictionary  the same as a head module
//   GetGenericPlmInterface  -> head GENERIC_PLM_INTERFACE (the user's, from PDMPGenericPlmInterface) User Vault
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.InteropServices;
using System.Xml.Linq;
using CalroTec;

namespace PDMPConnector
{
    [ComVisible(true), Guid("5D0F7A1E-3B2C-4E8A-9C61-7F2B8E4D1A01"), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IPDMPConnector
    {
        IXPlmDocument InvokeMethod(IXPlmDocument pInput);
        IParameterList InvokeMethod(IParameterList pInput);
    }

    [ComVisible(true), Guid("5D0F7A1E-3B2C-4E8A-9C61-7F2B8E4D1A02"), ProgId("PDMPConnector.CPDMPConnector"), ClassInterface(ClassInterfaceType.None)]
    public class CPDMPConnector : IPDMPConnector, SolmeTro.CXPlmComConnection
    {
        public const int E_FILE_NOT_IN_VAULT = unchecked((int)0x80040201);
        static readonly object Gate = new object();
        SolmeTro.CXPlmUtilities utilities;
        string connectedVault;

        public IParameterList InvokeMethod(IParameterList pInput) =>
            InvokeMethod(new CXPlmDocumentClass { ParameterList = pInput ?? new CParameterListClass() })?.ParameterList;

        public IXPlmDocument InvokeMethod(IXPlmDocument pInput)
        {
            if (pInput?.ParameterList == null) throw new ArgumentException("The request has no parameter list.");
            IParameterList pl = pInput.ParameterList;
            string fm = pl.getFieldFromStructureCollection("functionmodule", "XPlmHeader")?.StringValue;
            if (string.IsNullOrEmpty(fm)) fm = pl.getFieldFromStructureCollection("functionmodule", "FenraTraHeader")?.StringValue;
            if (string.IsNullOrEmpty(fm)) fm = pl.getFieldFromFieldCollection("functionmodule")?.StringValue;
            if (string.IsNullOrEmpty(fm)) throw new ArgumentException("functionmodule is not defined in structure XPlmHeader.");
            lock (Gate)
            {
                // Gate keeps requests in one process apart, and the lock file keeps requests from
                // other processes apart. Save is called before the lock file is deleted, even when
                // Run throws, so the next request finds the vault as this one left it.
                string lockFile = AcquireLock(VaultRoot);
                var call = new Call(this, pInput, Canonical(fm));
                try { return call.Run(); }
                finally
                {
                    try { call.vault?.Save(); }
                    finally { File.Delete(lockFile); }
                }
            }
        }

        /// <summary>One request at a time on the vaults of a root, across processes: a lock file made with CreateNew (stale after 60 s).</summary>
        static string AcquireLock(string root)
        {
            Directory.CreateDirectory(root);
            string path = Path.Combine(root, ".pdmp.lock");
            // Each failed CreateNew waits 50 ms. A lock file older than 60 s is deleted as stale.
            // After 1200 failed tries, about a minute of waiting, the filter no longer matches and
            // the IOException reaches the caller.
            for (int i = 0; ; i++)
            {
                try { using (new FileStream(path, FileMode.CreateNew, FileAccess.Write, FileShare.None)) return path; }
                catch (IOException) when (i < 1200)
                {
                    try { if (File.Exists(path) && DateTime.UtcNow - File.GetLastWriteTimeUtc(path) > TimeSpan.FromSeconds(60)) File.Delete(path); }
                    catch (IOException) { }
                    System.Threading.Thread.Sleep(50);
                }
            }
        }

        static readonly Dictionary<string, string> Aliases = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            ["getfiledetail"] = "getfiledetails", ["getlocalversion"] = "getlocalversions", ["getfileinlocalcache"] = "getfilesinlocalcache",
            ["getvariable"] = "getvariables", ["setvariable"] = "setvariables", ["getfolderdetails"] = "getfoldersdetails",
            ["setfoldervariables"] = "setfoldersvariables", ["addfolder"] = "addfolders", ["addfile"] = "addfiles", ["getaddfiledetails"] = "getaddfilesdetails",
            ["updatereference"] = "updatereferences", ["checkoutfile"] = "checkoutfiles", ["checkinfile"] = "checkinfiles",
            ["undocheckoutfile"] = "undocheckoutfiles", ["changestate"] = "changestates", ["showhistory"] = "showhistories",
            ["showfileshistory"] = "showhistories", ["showfilehistory"] = "showhistories", ["getversion"] = "getversions", ["getfilesversion"] = "getversions",
            ["getfileversion"] = "getversions", ["getversion_single"] = "getversions", ["getlatestversion"] = "getlatestversions",
            ["showfilecard"] = "showfilecards", ["showfoldercard"] = "showfoldercards", ["showfileproperty"] = "showfileproperties",
            ["browsefiles"] = "browsefile", ["createserialnumber"] = "createserialnumbers", ["updatecadbom"] = "updatecadboms",
            ["getstructure"] = "getstructures", ["getcomputedbom"] = "getcomputedboms", ["updatedictionary"] = "changedictionaries",
            ["changedictionary"] = "changedictionaries", ["getversioncontent"] = "getversionscontent", ["setversioncontent"] = "setversionscontent",
            ["getlatestversioncontent"] = "getlatestversionscontent", ["setlatestversioncontent"] = "setlatestversionscontent",
        };

        static string Canonical(string fm)
        {
            // For example, "CheckOutFile_Silent" becomes "checkoutfile_silent". That is no alias,
            // so it loses "_silent" to give "checkoutfile", which the alias table maps to
            // "checkoutfiles".
            string s = fm.Trim().ToLowerInvariant();
            if (Aliases.TryGetValue(s, out string c)) return c;
            foreach (string suffix in new[] { "_silent", "_bulk", "bulk", "_single" })
                if (s.EndsWith(suffix) && s.Length > suffix.Length) s = s.Substring(0, s.Length - suffix.Length);
            return Aliases.TryGetValue(s, out c) ? c : s;
        }

        internal string Prop(string name)
        {
            if (utilities == null)
            {
                var u = new SolmeTro.CXPlmUtilitiesClass();
                u.ReadXmlConfigurationFiles();
                utilities = u;
            }
            string v = utilities.GetProperty(name);
            return string.IsNullOrWhiteSpace(v) ? null : v.Trim();
        }

        /// <summary>
        /// The root comes from the PDMPVaultRoot environment variable, else the PDMPVaultRoot
        /// property, else a PDMPVaults folder in the temp path. It is worked out again on every
        /// use.
        /// </summary>
        internal string VaultRoot => Environment.GetEnvironmentVariable("PDMPVaultRoot") is string env && env.Trim().Length > 0 ? env.Trim()
            : Prop("PDMPVaultRoot") ?? Path.Combine(Path.GetTempPath(), "PDMPVaults");
        internal string UserName => Prop("PDMPVaultUser") ?? Environment.UserName;
        internal string UserFullName => Prop("PDMPVaultUserFullName") ?? UserName;
        internal static string Computer => Dns.GetHostName();

        /// <summary>One request: its head, children, vault and result.</summary>
        class Call
        {
            readonly CPDMPConnector owner;
            readonly IXPlmDocument head;
            readonly string module;
            internal Vault vault;
            readonly IXPlmDocument result = new CXPlmDocumentClass { Children = new CXPlmDocumentCollectionClass() };
            readonly Dictionary<string, CTableClass> tables = new Dictionary<string, CTableClass>(StringComparer.OrdinalIgnoreCase);

            public Call(CPDMPConnector owner, IXPlmDocument head, string module) { this.owner = owner; this.head = head; this.module = module; }

            List<IXPlmDocument> Kids(bool headIfNone)
            {
                var kids = head.Children?.Cast<IXPlmDocument>().ToList() ?? new List<IXPlmDocument>();
                // A request without child documents is answered as if the head were its one child,
                // when asked or when the head carries a naming field. A flat parameter list from
                // InvokeMethod(IParameterList) therefore still gets one result child.
                if (kids.Count == 0 && (headIfNone || new[] { "ModelFullName", "FileID", "FolderID", "TargetPath", "DictionaryName", "SerialNumberName" }.Any(n => Own(head, n).Length > 0)))
                    kids.Add(head);
                return kids;
            }

            // ---- request fields: the child's own value wins, else the head's
            static string Own(IXPlmDocument d, string name) => d?.ParameterList?.getFieldFromFieldCollection(name)?.StringValue ?? "";
            string F(IXPlmDocument c, string name) { string v = Own(c, name); return v.Length > 0 ? v : Own(head, name); }
            IStructure S(IXPlmDocument c, string name)
            {
                IStructure s = c?.ParameterList?.getStructure(name);
                if (s?.FieldCollection != null && s.FieldCollection.Count > 0) return s;
                return head.ParameterList.getStructure(name) ?? s;
            }
            ITable T(IXPlmDocument c, string name) => c?.ParameterList?.getTable(name) ?? head.ParameterList.getTable(name);
            static int Int(string s, int dflt = 0) => int.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, out int v) ? v : dflt;
            static bool Bool(string s, bool dflt) => string.IsNullOrWhiteSpace(s) ? dflt : s.Trim() == "1" || s.Trim().Equals("true", StringComparison.OrdinalIgnoreCase);

            static void Set(IXPlmDocument d, string name, object value)
            {
                IField f = d.ParameterList.FieldCollection.getItemByName(name);
                if (f == null) d.ParameterList.FieldCollection.AddField(name, value ?? "");
                else f.Value = value ?? "";
            }

            // ---- vault selection
            Vault OpenVault(string name = null, string path = null)
            {
                string root = owner.VaultRoot;
                if (string.IsNullOrEmpty(name) && Vault.Norm(path) is string p && Directory.Exists(root))
                    foreach (string d in Directory.GetDirectories(root))
                        if (p.StartsWith(Vault.Norm(d) + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)) { name = Path.GetFileName(d); break; }
                // The vault name is the one given, else the vault folder under the root that holds
                // the path, else the vault chosen by connect, else the PDMPVaultName property,
                // else PDMPVault.
                if (string.IsNullOrEmpty(name)) name = owner.connectedVault ?? owner.Prop("PDMPVaultName") ?? "PDMPVault";
                return Vault.Open(Path.Combine(root, name));
            }

            XElement Me => vault.User(owner.UserName, owner.UserFullName, owner.Prop("PDMPGenericPlmInterface"));
            string LockPath => vault.Dir + "\\";
            bool LockedByMe(XElement f) => string.Equals((string)f.Attribute("LockUser"), owner.UserName, StringComparison.OrdinalIgnoreCase)
                && string.Equals((string)f.Attribute("LockComputer"), Computer, StringComparison.OrdinalIgnoreCase);
            bool Locked(XElement f) => !string.IsNullOrEmpty((string)f.Attribute("LockUser"));
            string[] States => (owner.Prop("PDMPWorkflowStates") ?? "Work in Progress;Pending Approval;Approved").Split(';').Select(s => s.Trim()).Where(s => s.Length > 0).ToArray();

            /// <summary>The vault file a request child names, or null for a path that names none. An unknown FileID throws 0x80040201.</summary>
            XElement FileOf(IXPlmDocument c, out string requested)
            {
                requested = Own(c, "ModelFullName");
                int id = Int(Own(c, "FileID"));
                if (id > 0)
                {
                    XElement f = vault.FileById(id);
                    if (f == null) throw new COMException("The file with ID " + id + " is not in the vault " + vault.Name + ".", E_FILE_NOT_IN_VAULT);
                    return f;
                }
                return vault.FileByPath(requested);
            }

            XElement FolderOf(IXPlmDocument c, bool create = false, bool rootIfNone = false)
            {
                int id = Int(F(c, "FolderID"));
                if (id > 0) return vault.FolderById(id);
                foreach (string n in new[] { "ModelFullName", "TargetPath", "DefaultFolder" })
                {
                    string p = Own(c, n);
                    if (p.Length == 0) continue;
                    if (vault.Rel(p) == null && !Path.IsPathRooted(p.Replace('\\', '/'))) p = Path.Combine(vault.Dir, p.Replace('\\', '/'));
                    return vault.FolderByPath(p, create);
                }
                return rootIfNone ? vault.FolderById(1) : null;
            }

            // A request field OmitUnknownFileFields true (012's transactions): a file not in the vault gets no FileID, FolderID and IsLocked.
            IXPlmDocument OmitIds(IXPlmDocument c, IXPlmDocument r)
            {
                if (Own(r, "FileID") == "0" && Bool(F(c, "OmitUnknownFileFields"), false))
                    foreach (string n in new[] { "FileID", "FolderID", "IsLocked" }) r.ParameterList.FieldCollection.RemoveByName(n);
                return r;
            }

            // ---- result pieces
            IXPlmDocument Details(XElement f, string requested, IXPlmDocument into = null)
            {
                IXPlmDocument r = into ?? new CXPlmDocumentClass();
                if (f == null)
                {
                    Set(r, "ModelFullName", requested);
                    // FileID "0" and empty locks: the fields an engine later fills from addFiles (016, 018).
                    foreach (string n in new[] { "FileID", "FolderID" }) Set(r, n, "0");
                    foreach (string n in new[] { "LockedByUser", "LockedOnComputer", "LockPath", "mbsLockUser", "mbsLockComputer", "mbsLockPath" }) Set(r, n, "");
                    Set(r, "IsLocked", "False");
                    Set(r, "ResultID", "1");
                    Set(r, "Result", "The file is not in the vault " + vault.Name + ".");
                    return r;
                }
                string path = vault.FilePath(f), user = (string)f.Attribute("LockUser") ?? "", computer = (string)f.Attribute("LockComputer") ?? "",
                    lockPath = (string)f.Attribute("LockPath") ?? "";
                int latest = vault.Latest(f), local = vault.LocalVersion(f);
                Set(r, "FileID", (string)f.Attribute("ID"));
                Set(r, "FolderID", (string)f.Attribute("Folder"));
                Set(r, "ModelFullName", string.IsNullOrEmpty(requested) ? path : requested);
                Set(r, "Name", (string)f.Attribute("Name"));
                Set(r, "GetLocalPath", path);
                Set(r, "mbsPath", path);
                Set(r, "IsLocked", user.Length > 0 ? "True" : "False");
                foreach (string p in new[] { "", "mbs", "sellario" })
                {
                    Set(r, p.Length == 0 ? "LockedByUser" : p + "LockUser", user);
                    Set(r, p.Length == 0 ? "LockedOnComputer" : p + "LockComputer", computer);
                    Set(r, p + "LockPath", lockPath);
                }
                Set(r, "CurrentVersion", latest.ToString(CultureInfo.InvariantCulture));
                Set(r, "LatestVersion", latest.ToString(CultureInfo.InvariantCulture));
                Set(r, "mlLatestVersion", latest.ToString(CultureInfo.InvariantCulture));
                Set(r, "LocalVersion", local.ToString(CultureInfo.InvariantCulture));
                Set(r, "mlLocalVersion", local.ToString(CultureInfo.InvariantCulture));
                Set(r, "GetLocalVersionNo", local.ToString(CultureInfo.InvariantCulture));
                Set(r, "CurrentRevision", (string)f.Attribute("Revision") ?? "");
                Set(r, "CurrentState", (string)f.Attribute("State") ?? "");
                Set(r, "moCurrentState", (string)f.Attribute("State") ?? "");
                if (r.ParameterList.getFieldFromFieldCollection("ResultID") == null) { Set(r, "ResultID", "0"); Set(r, "Result", "OK"); }
                return r;
            }

            IXPlmDocument Ids(XElement f, string requested)
            {
                var r = new CXPlmDocumentClass();
                if (f != null) { Set(r, "FileID", (string)f.Attribute("ID")); Set(r, "FolderID", (string)f.Attribute("Folder")); }
                Set(r, "ModelFullName", string.IsNullOrEmpty(requested) && f != null ? vault.FilePath(f) : requested);
                return r;
            }

            IXPlmDocument FolderDetails(XElement folder, IXPlmDocument r = null)
            {
                r = r ?? new CXPlmDocumentClass();
                if (folder == null) { Set(r, "ResultID", "1"); Set(r, "Result", "The folder is not in the vault " + vault.Name + "."); return r; }
                string path = vault.FolderPath(folder);
                Set(r, "FolderID", (string)folder.Attribute("ID"));
                Set(r, "ModelFullName", path);
                Set(r, "TargetPath", path);
                Set(r, "Name", Path.GetFileName(path));
                var vs = new CStructureClass { Name = "VariableSet" };
                foreach (XElement v in folder.Elements("Variable")) vs.FieldCollection.AddField((string)v.Attribute("Name"), (string)v.Attribute("Value"));
                r.ParameterList.StructureCollection.Add(vs);
                Set(r, "ResultID", "0");
                return r;
            }

            void Row(string table, XElement f, string requested, string message = null, int version = -1)
            {
                if (!tables.TryGetValue(table, out CTableClass t)) return;
                var row = new CFieldCollectionClass();
                if (f != null)
                {
                    row.AddField("FileID", (string)f.Attribute("ID"));
                    row.AddField("FolderID", (string)f.Attribute("Folder"));
                    row.AddField("Name", (string)f.Attribute("Name"));
                }
                row.AddField("ModelFullName", string.IsNullOrEmpty(requested) && f != null ? vault.FilePath(f) : requested ?? "");
                row.AddField("Version", (version >= 0 ? version : f != null ? vault.Latest(f) : 0).ToString(CultureInfo.InvariantCulture));
                if (message != null) row.AddField("Result", message);
                t.FieldCollectionTable.Add(row);
            }

            void Tables(string prefix, params string[] names)
            {
                foreach (string n in names) tables[prefix + "_" + n] = new CTableClass { Name = prefix + "_" + n };
            }

            IXPlmDocument Fail(IXPlmDocument r, string table, XElement f, string requested, string id, string message)
            {
                Set(r, "ResultID", id);
                Set(r, "Result", message);
                Row(table, f, requested, message);
                return r;
            }

            // ---- local copies
            void MakeWritable(string path, bool writable)
            {
                if (!File.Exists(path)) return;
                FileAttributes a = File.GetAttributes(path);
                // A copy that is not to be writable is made read-only unless
                // PDMPReadOnlyLocalCopies holds a value other than 1 or true. An empty property
                // counts as true.
                bool ro = !writable && Bool(owner.Prop("PDMPReadOnlyLocalCopies"), true);
                File.SetAttributes(path, ro ? a | FileAttributes.ReadOnly : a & ~FileAttributes.ReadOnly);
            }

            /// <summary>Writes version no of f to target (a file path; null = the local copy) and records the local version.</summary>
            void Retrieve(XElement f, int no, string target = null)
            {
                string src = vault.ArchivePath(f, no), dst = target ?? vault.FilePath(f);
                if (!File.Exists(src)) throw new IOException("Version " + no + " of " + (string)f.Attribute("Name") + " is not in the archive.");
                Directory.CreateDirectory(Path.GetDirectoryName(dst));
                if (File.Exists(dst)) File.SetAttributes(dst, File.GetAttributes(dst) & ~FileAttributes.ReadOnly);
                File.Copy(src, dst, true);
                if (target != null) return;
                f.SetAttributeValue("LocalVersion", no);
                vault.Dirty = true;
                MakeWritable(dst, LockedByMe(f));
            }

            bool LocalIsCurrent(XElement f, int no) => vault.LocalVersion(f) == no && vault.SameContent(vault.FilePath(f), vault.ArchivePath(f, no));

            void ReadModelReferences(XElement f)
            {
                if ((bool?)f.Attribute("RefsExplicit") == true) return;
                List<string> refs;
                try { refs = XPlmStubs.ModelFile.Load(vault.FilePath(f)).ReferencePaths.ToList(); }
                catch (Exception) { return; }
                f.Elements("Reference").Remove();
                foreach (var p in refs.Select(Vault.Norm).Where(p => p != null).GroupBy(p => p, StringComparer.OrdinalIgnoreCase))
                    f.Add(new XElement("Reference", new XAttribute("FileID", (string)vault.FileByPath(p.Key)?.Attribute("ID") ?? "0"), new XAttribute("Path", p.Key),
                        new XAttribute("Quantity", p.Count()), new XAttribute("ShowInBOM", true)));
                vault.Dirty = true;
            }

            IEnumerable<(XElement file, string path, string quantity)> References(XElement f)
            {
                foreach (XElement r in f.Elements("Reference").ToList())
                {
                    int id = Int((string)r.Attribute("FileID"));
                    XElement x = (id > 0 ? vault.FileById(id) : null) ?? vault.FileByPath((string)r.Attribute("Path"));
                    yield return (x, x != null ? vault.FilePath(x) : (string)r.Attribute("Path"), (string)r.Attribute("Quantity"));
                }
            }

            // ---- the run
            public IXPlmDocument Run()
            {
                string headPath = Own(head, "ModelFullName");
                if (headPath.Length == 0) headPath = head.Children?.Cast<IXPlmDocument>().Select(k => Own(k, "ModelFullName")).FirstOrDefault(x => x.Length > 0) ?? "";
                switch (module)
                {
                    case "connect": vault = OpenVault(Own(head, "VaultName").Length > 0 ? Own(head, "VaultName") : Own(head, "Vault"), headPath); owner.connectedVault = vault.Name; break;
                    default: vault = OpenVault(null, module == "disconnect" || module == "getvaultviews" ? null : headPath); break;
                }
                XElement me = Me;
                Set(result, "Vault", vault.Name);
                Set(result, "VaultFullPath", vault.Dir);
                Set(result, "ResultID", "0");
                switch (module)
                {
                    case "connect":
                        Set(result, "VaultName", vault.Name);
                        Set(result, "User", (string)me.Attribute("Name"));
                        Set(result, "UserID", (string)me.Attribute("ID"));
                        Set(result, "UserFullName", (string)me.Attribute("FullName"));
                        Set(result, "Computer", Computer);
                        break;
                    case "disconnect": owner.connectedVault = null; break;
                    case "getvaultviews":
                        var views = new CStructureClass { Name = "Result" };
                        if (Directory.Exists(owner.VaultRoot))
                            foreach (string d in Directory.GetDirectories(owner.VaultRoot).Where(Vault.Exists).OrderBy(d => d, StringComparer.OrdinalIgnoreCase))
                                views.FieldCollection.AddField(Path.GetFileName(d), Vault.Norm(d));
                        result.ParameterList.StructureCollection.Add(views);
                        break;
                    case "getgenericplminterface":
                        Set(result, "GENERIC_PLM_INTERFACE", (string)me.Attribute("GenericPlmInterface") ?? "");
                        Set(result, "User", (string)me.Attribute("Name"));
                        break;
                    case "showsearchtool":
                        // Search.exe is looked for beside this assembly and started without
                        // waiting. Disposing the Process object leaves the started process
                        // running.
                        string installDir = Path.GetDirectoryName(new Uri(typeof(CPDMPConnector).Assembly.CodeBase).LocalPath);
                        Process.Start(new ProcessStartInfo(Path.Combine(installDir, "Search.exe"), "/V:" + vault.Name) { UseShellExecute = false }).Dispose();
                        Set(result, "Result", "OK");
                        break;
                    case "browsefile": BrowseFile(); break;
                    case "browsefolder": FolderDetails(FolderOf(head, false, true), result); break;
                    case "search": Search(); break;
                    case "readtransactiondictionary":
                    case "changedictionaries": foreach (var c in Kids(false)) Add(Dictionary(c)); break;
                    case "getlocalversions": foreach (var c in Kids(true)) LocalVersions(c); break;
                    default: PerChild(); break;
                }
                foreach (CTableClass t in tables.Values)
                {
                    result.ParameterList.TableCollection.Add(Clone(t));
                    foreach (IXPlmDocument r in result.Children) r.ParameterList.TableCollection.Add(Clone(t));
                }
                return result;
            }

            static CTableClass Clone(CTableClass t) => new CTableClass { Name = t.Name, FieldCollectionTable = t.FieldCollectionTable.clone() };
            void Add(IXPlmDocument r) => result.Children.Add(r);

            void PerChild()
            {
                Func<IXPlmDocument, IXPlmDocument> op;
                switch (module)
                {
                    case "getfiledetails": op = c => OmitIds(c, Details(FileOf(c, out string p), p)); break;
                    case "getvariables": op = GetVariables; break;
                    case "setvariables": op = SetVariables; break;
                    case "getfoldersdetails": op = c => FolderDetails(FolderOf(c)); break;
                    case "setfoldersvariables": op = SetFolderVariables; break;
                    case "addfolders": op = c => FolderDetails(FolderOf(c, true)); break;
                    case "getaddfilesdetails": op = c => AddFile(c, false); break;
                    case "addfiles": op = c => AddFile(c, true); break;
                    case "updatereferences": op = UpdateReferences; break;
                    case "getstructures": op = c => Structure(FileOf(c, out string p), p, Int(F(c, "Level")), new HashSet<XElement>()); break;
                    case "checkoutfiles": Tables("Egflf", "GetLocked", "GetRetrieved", "GetUnprocessed", "GetFailed"); op = Checkout; break;
                    case "checkinfiles": Tables("Euflf", "GetUnlocked", "GetUndoLocked", "GetUnprocessed", "GetFailed"); op = c => Checkin(c, false); break;
                    case "undocheckoutfiles": Tables("Euflf", "GetUnlocked", "GetUndoLocked", "GetUnprocessed", "GetFailed"); op = c => Checkin(c, true); break;
                    case "changestates": Tables("Ecsflf", "GetChanged", "GetUnprocessed", "GetFailed"); op = ChangeState; break;
                    case "showhistories": op = History; break;
                    case "getversions": case "getlatestversions": case "getfilesinlocalcache":
                        Tables("Egflf", "GetRetrieved", "GetUnprocessed", "GetFailed"); op = GetVersion; break;
                    case "getversionscontent": case "getlatestversionscontent":
                        foreach (var c in Kids(false)) VersionContent(c, module == "getlatestversionscontent");
                        return;
                    case "setversionscontent": case "setlatestversionscontent":
                        Tables("Egflf", "GetRetrieved", "GetUnprocessed", "GetFailed"); op = SetVersionContent; break;
                    case "showfilecards": case "showfileproperties": op = c => { var r = Details(FileOf(c, out string p), p); Set(r, "Result", "OK"); return r; }; Set(result, "Result", "OK"); break;
                    case "showfoldercards": op = c => { var r = FolderDetails(FolderOf(c, false, true)); Set(r, "Result", "OK"); return r; }; Set(result, "Result", "OK"); break;
                    case "createserialnumbers": op = SerialNumber; break;
                    case "updatecadboms": op = UpdateBom; break;
                    case "getcomputedboms": op = ComputedBom; break;
                    default: throw new NotSupportedException("The function module '" + module + "' is not supported by the vault " + vault.Name + ".");
                }
                foreach (IXPlmDocument c in Kids(false)) Add(op(c));
            }

            // ---- files
            IXPlmDocument GetVariables(IXPlmDocument c)
            {
                XElement f = FileOf(c, out string p);
                IXPlmDocument r = Ids(f, p);
                if (Own(c, "Configuration").Length > 0) Set(r, "Configuration", Own(c, "Configuration"));
                if (f == null) { Set(r, "ResultID", "1"); return r; }
                IStructure vs = S(c, "VariableSet");
                IEnumerable<string> names = vs?.FieldCollection != null && vs.FieldCollection.Count > 0
                    ? vs.FieldCollection.Cast<IField>().Select(x => x.Name) : f.Elements("Variable").Select(x => (string)x.Attribute("Name"));
                foreach (string n in names.ToList()) Set(r, n, Vault.Var(f, n) ?? "");
                return r;
            }

            IXPlmDocument SetVariables(IXPlmDocument c)
            {
                XElement f = FileOf(c, out string p);
                if (f == null) return Details(null, p);
                if (Locked(f) && !LockedByMe(f)) return Fail(Details(f, p), null, f, p, "3", "The file is checked out by " + (string)f.Attribute("LockUser") + ".");
                IStructure vs = S(c, "VariableSet");
                if (vs?.FieldCollection != null) foreach (IField x in vs.FieldCollection) vault.SetVar(f, x.Name, x.StringValue);
                return Details(f, p);
            }

            IXPlmDocument SetFolderVariables(IXPlmDocument c)
            {
                XElement folder = FolderOf(c);
                IStructure vs = S(c, "VariableSet");
                if (folder != null && vs?.FieldCollection != null) foreach (IField x in vs.FieldCollection) vault.SetVar(folder, x.Name, x.StringValue);
                return FolderDetails(folder);
            }

            IXPlmDocument AddFile(IXPlmDocument c, bool doAdd)
            {
                string source = Own(c, "ModelFullName"), dirGiven = F(c, "TargetPath").Replace('\\', '/'), newName = Own(c, "NewName");
                string name = newName.Length > 0 ? newName : Path.GetFileName(source.Replace('\\', '/')), srcNorm = Vault.Norm(source);
                string dir = dirGiven.Length > 0 ? (Path.IsPathRooted(dirGiven) ? dirGiven : Path.Combine(vault.Dir, dirGiven))
                    : srcNorm != null && vault.Rel(srcNorm) is string rel && rel.Length > 0 ? Path.GetDirectoryName(srcNorm) : vault.Dir;
                string targetNorm = Vault.Norm(Path.Combine(Vault.Norm(dir) ?? vault.Dir, name));
                string target = string.Equals(targetNorm, srcNorm, StringComparison.OrdinalIgnoreCase) ? source : targetNorm;
                XElement existing = vault.FileByPath(target);
                bool sourceThere = File.Exists(Vault.Norm(source) ?? "");
                IXPlmDocument r;
                string id = existing != null ? "2" : !sourceThere ? "1" : vault.Rel(target) == null ? "4" : "0";
                string text = id == "2" ? "The file is already in the vault." : id == "1" ? "The file " + source + " does not exist." : id == "4" ? "The target is not in the vault " + vault.Name + "." : "added";
                if (!doAdd || id != "0")
                {
                    r = existing != null ? Details(existing, target) : new CXPlmDocumentClass();
                    Set(r, "ModelFullName", doAdd ? target : source);
                    Set(r, "Edmrip_CheckAdd", id == "0" ? "True" : "False");
                    Set(r, "Edmrip_FileName", name);
                    Set(r, "Edmrip_FoundPath", Path.GetDirectoryName(targetNorm) ?? "");
                }
                else
                {
                    string dst = targetNorm, src = srcNorm;
                    XElement folder = vault.FolderByPath(Path.GetDirectoryName(dst), true);
                    if (!string.Equals(src, dst, StringComparison.OrdinalIgnoreCase))
                    {
                        if (File.Exists(dst)) File.SetAttributes(dst, File.GetAttributes(dst) & ~FileAttributes.ReadOnly);
                        File.Copy(src, dst, true);
                    }
                    var f = new XElement("File", new XAttribute("ID", vault.NextId("NextFileID")), new XAttribute("Folder", (string)folder.Attribute("ID")),
                        new XAttribute("Name", Path.GetFileName(dst)), new XAttribute("State", States.FirstOrDefault() ?? ""), new XAttribute("Revision", ""),
                        new XAttribute("LocalVersion", 0), new XAttribute("LockUser", owner.UserName), new XAttribute("LockComputer", Computer), new XAttribute("LockPath", LockPath),
                        new XAttribute("Added", DateTime.Now.ToString("s", CultureInfo.InvariantCulture)));
                    vault.Root.Add(f);
                    vault.Dirty = true;
                    MakeWritable(dst, true);
                    ReadModelReferences(f);
                    r = Details(f, target);
                    Set(r, "Edmrip_CheckAdd", "True");
                }
                Set(r, "SourceFullName", source);
                Set(r, "TargetFullName", target);
                Set(r, "ResultID", id);
                Set(r, "Result", text);
                return r;
            }

            IXPlmDocument UpdateReferences(IXPlmDocument c)
            {
                XElement f = FileOf(c, out string p);
                if (f == null) return Details(null, p);
                f.Elements("Reference").Remove();
                foreach (IXPlmDocument rc in c.Children?.Cast<IXPlmDocument>() ?? Enumerable.Empty<IXPlmDocument>())
                {
                    XElement x = FileOf(rc, out string rp);
                    f.Add(new XElement("Reference", new XAttribute("FileID", (string)x?.Attribute("ID") ?? "0"), new XAttribute("Path", x != null ? vault.FilePath(x) : Vault.Norm(rp) ?? rp),
                        new XAttribute("Quantity", Own(rc, "Quantity").Length > 0 ? Own(rc, "Quantity") : "1"), new XAttribute("ShowInBOM", Bool(Own(rc, "ShowInBOM"), true))));
                }
                f.SetAttributeValue("RefsExplicit", true);
                vault.Dirty = true;
                IXPlmDocument r = Details(f, p);
                Set(r, "ReferenceCount", f.Elements("Reference").Count().ToString(CultureInfo.InvariantCulture));
                return r;
            }

            IXPlmDocument Structure(XElement f, string p, int level, HashSet<XElement> seen, int depth = 1)
            {
                IXPlmDocument r = Details(f, p);
                r.Children = new CXPlmDocumentCollectionClass();
                if (f == null || !seen.Add(f) || (level > 0 && depth > level)) return r;
                foreach (var (x, path, q) in References(f))
                {
                    IXPlmDocument rr = x != null ? Structure(x, path, level, seen, depth + 1) : Details(null, path);
                    Set(rr, "Quantity", q ?? "1");
                    rr.Father = r;
                    r.Children.Add(rr);
                }
                seen.Remove(f);
                return r;
            }

            IXPlmDocument Checkout(IXPlmDocument c)
            {
                XElement f = FileOf(c, out string p);
                IXPlmDocument r;
                if (f == null) return Fail(Details(null, p), "Egflf_GetUnprocessed", null, p, "1", "The file is not in the vault " + vault.Name + ".");
                if (Locked(f) && !LockedByMe(f))
                    return Fail(Details(f, p), "Egflf_GetFailed", f, p, "3", "The file is checked out by " + (string)f.Attribute("LockUser") + " on " + (string)f.Attribute("LockComputer") + ".");
                int latest = vault.Latest(f);
                if (!LockedByMe(f) && latest > 0 && !LocalIsCurrent(f, latest)) { Retrieve(f, latest); Row("Egflf_GetRetrieved", f, p); }
                f.SetAttributeValue("LockUser", owner.UserName);
                f.SetAttributeValue("LockComputer", Computer);
                f.SetAttributeValue("LockPath", LockPath);
                vault.Dirty = true;
                MakeWritable(vault.FilePath(f), true);
                Row("Egflf_GetLocked", f, p);
                r = Details(f, p);
                return r;
            }

            /// <summary>Check-in (undo = false) or undo check-out of a file checked out by this user on this computer.</summary>
            IXPlmDocument Checkin(IXPlmDocument c, bool undo)
            {
                XElement f = FileOf(c, out string p);
                if (f == null) return Fail(Details(null, p), "Euflf_GetUnprocessed", null, p, "1", "The file is not in the vault " + vault.Name + ".");
                if (!LockedByMe(f))
                    return Fail(Details(f, p), Locked(f) ? "Euflf_GetFailed" : "Euflf_GetUnprocessed", f, p, "3",
                        Locked(f) ? "The file is checked out by " + (string)f.Attribute("LockUser") + " on " + (string)f.Attribute("LockComputer") + "." : "The file is not checked out.");
                string local = vault.FilePath(f);
                int latest = vault.Latest(f);
                if (undo)
                {
                    if (latest == 0)
                    {
                        Row("Euflf_GetUndoLocked", f, p, null, 0);
                        IXPlmDocument gone = Details(f, p);
                        f.Remove();
                        vault.Dirty = true;
                        MakeWritable(local, true);
                        Set(gone, "IsLocked", "False");
                        Set(gone, "Result", "The file was never checked in and left the vault.");
                        return gone;
                    }
                    f.SetAttributeValue("LockUser", null); f.SetAttributeValue("LockComputer", null); f.SetAttributeValue("LockPath", null);
                    vault.Dirty = true;
                    if (!LocalIsCurrent(f, latest)) Retrieve(f, latest);
                    MakeWritable(local, false);
                    Row("Euflf_GetUndoLocked", f, p);
                    return Details(f, p);
                }
                if (!File.Exists(local)) return Fail(Details(f, p), "Euflf_GetFailed", f, p, "4", "The local copy " + local + " does not exist.");
                ReadModelReferences(f);
                // A new archived version is made only on a first check-in or when the local copy
                // differs from the latest archived one. Otherwise the file is just unlocked.
                if (latest == 0 || !vault.SameContent(local, vault.ArchivePath(f, latest)))
                {
                    int no = latest + 1;
                    Directory.CreateDirectory(Path.GetDirectoryName(vault.ArchivePath(f, no)));
                    File.Copy(local, vault.ArchivePath(f, no), true);
                    f.Add(new XElement("Version", new XAttribute("No", no), new XAttribute("User", owner.UserName), new XAttribute("Date", DateTime.Now.ToString("s", CultureInfo.InvariantCulture)),
                        new XAttribute("Comment", F(c, "Comment").Length > 0 ? F(c, "Comment") : F(c, "VersionComment")), new XAttribute("Revision", (string)f.Attribute("Revision") ?? ""),
                        new XAttribute("State", (string)f.Attribute("State") ?? "")));
                    f.SetAttributeValue("LocalVersion", no);
                }
                f.SetAttributeValue("LockUser", null); f.SetAttributeValue("LockComputer", null); f.SetAttributeValue("LockPath", null);
                vault.Dirty = true;
                MakeWritable(local, false);
                Row("Euflf_GetUnlocked", f, p);
                return Details(f, p);
            }

            IXPlmDocument ChangeState(IXPlmDocument c)
            {
                XElement f = FileOf(c, out string p);
                if (f == null) return Fail(Details(null, p), "Ecsflf_GetUnprocessed", null, p, "1", "The file is not in the vault " + vault.Name + ".");
                if (Locked(f)) return Fail(Details(f, p), "Ecsflf_GetFailed", f, p, "3", "The file is checked out by " + (string)f.Attribute("LockUser") + ".");
                string[] states = States;
                string current = (string)f.Attribute("State") ?? "";
                string wanted = new[] { "State", "TargetState", "StateName", "Transition" }.Select(n => F(c, n)).FirstOrDefault(s => s.Length > 0);
                int at = Array.FindIndex(states, s => s.Equals(current, StringComparison.OrdinalIgnoreCase));
                string target = wanted != null ? states.FirstOrDefault(s => s.Equals(wanted, StringComparison.OrdinalIgnoreCase)) : at + 1 < states.Length ? states[at + 1] : null;
                if (target == null || target.Equals(current, StringComparison.OrdinalIgnoreCase))
                    return Fail(Details(f, p), "Ecsflf_GetUnprocessed", f, p, "5", "No transition from '" + current + "'" + (wanted != null ? " to '" + wanted + "'." : "."));
                f.SetAttributeValue("State", target);
                if (target == states.Last()) f.SetAttributeValue("Revision", Vault.NextRevision((string)f.Attribute("Revision")));
                f.Add(new XElement("Transition", new XAttribute("From", current), new XAttribute("To", target), new XAttribute("User", owner.UserName),
                    new XAttribute("Date", DateTime.Now.ToString("s", CultureInfo.InvariantCulture)), new XAttribute("Comment", F(c, "Comment"))));
                vault.Dirty = true;
                Row("Ecsflf_GetChanged", f, p);
                return Details(f, p);
            }

            IXPlmDocument History(IXPlmDocument c)
            {
                XElement f = FileOf(c, out string p);
                IXPlmDocument r = Details(f, p);
                if (f == null) return r;
                // PDMP_HISTORY_VERSION stands for the user's pick, else the request's Version is
                // used. A number with no such version falls back to the latest.
                string pick = Environment.GetEnvironmentVariable("PDMP_HISTORY_VERSION");
                int wanted = Int(string.IsNullOrWhiteSpace(pick) ? F(c, "Version") : pick.Trim());
                int version = vault.VersionOf(f, wanted) != null ? wanted : vault.Latest(f);
                if (version > 0) Set(r, "Version", version.ToString(CultureInfo.InvariantCulture));
                var t = new CTableClass { Name = "Versions" };
                foreach (XElement v in f.Elements("Version"))
                {
                    var row = new CFieldCollectionClass();
                    foreach (string n in new[] { "No", "User", "Date", "Comment", "Revision", "State" }) row.AddField(n == "No" ? "Version" : n, (string)v.Attribute(n) ?? "");
                    t.FieldCollectionTable.Add(row);
                }
                r.ParameterList.TableCollection.Add(t);
                return r;
            }

            IXPlmDocument GetVersion(IXPlmDocument c)
            {
                XElement f = FileOf(c, out string p);
                if (f == null) return Fail(Details(null, p), "Egflf_GetUnprocessed", null, p, "1", "The file is not in the vault " + vault.Name + ".");
                int latest = vault.Latest(f), wanted = module == "getversions" ? Int(F(c, "Version")) : 0;
                int no = wanted > 0 && vault.VersionOf(f, wanted) != null ? wanted : latest;
                if (wanted > 0 && no != wanted) return Fail(Details(f, p), "Egflf_GetFailed", f, p, "6", "The file has no version " + wanted + ".");
                if (no == 0) return Fail(Details(f, p), "Egflf_GetUnprocessed", f, p, "7", "The file has no checked-in version yet.");
                string targetDir = F(c, "TargetPath");
                string localDir = Path.GetDirectoryName(vault.FilePath(f));
                if (targetDir.Length > 0 && !string.Equals(Vault.Norm(targetDir), localDir, StringComparison.OrdinalIgnoreCase))
                {
                    string target = Path.Combine(Vault.Norm(targetDir), (string)f.Attribute("Name"));
                    Retrieve(f, no, target);
                    Row("Egflf_GetRetrieved", f, target, null, no);
                    IXPlmDocument r = Details(f, p);
                    Set(r, "TargetFullName", target);
                    Set(r, "Version", no.ToString(CultureInfo.InvariantCulture));
                    return r;
                }
                if (LockedByMe(f)) return Fail(Details(f, p), "Egflf_GetUnprocessed", f, p, "3", "The file is checked out by you; its local copy is kept.");
                if (!LocalIsCurrent(f, no)) { Retrieve(f, no); Row("Egflf_GetRetrieved", f, p, null, no); }
                IXPlmDocument rr = Details(f, p);
                Set(rr, "Version", no.ToString(CultureInfo.InvariantCulture));
                return rr;
            }

            void LocalVersions(IXPlmDocument c)
            {
                XElement f = FileOf(c, out string p);
                IEnumerable<XElement> files = f != null ? new[] { f } : string.IsNullOrEmpty(p) && Int(Own(c, "FileID")) == 0
                    ? vault.Files.Where(x => File.Exists(vault.FilePath(x))).ToList() : Enumerable.Empty<XElement>();
                if (f == null && !string.IsNullOrEmpty(p)) { Add(Details(null, p)); return; }
                foreach (XElement x in files)
                {
                    IXPlmDocument r = Ids(x, x == f ? p : null);
                    int local = vault.LocalVersion(x);
                    foreach (string n in new[] { "mlLocalVersion", "LocalVersion", "GetLocalVersionNo" }) Set(r, n, local.ToString(CultureInfo.InvariantCulture));
                    Set(r, "LocalRevision", (string)vault.VersionOf(x, local)?.Attribute("Revision") ?? "");
                    Set(r, "CurrentRevision", (string)x.Attribute("Revision") ?? "");
                    Set(r, "mlLatestVersion", vault.Latest(x).ToString(CultureInfo.InvariantCulture));
                    Set(r, "ResultID", "0");
                    Add(r);
                }
            }

            IXPlmDocument Item(XElement f, string path, int attached)
            {
                var r = Ids(f, path);
                int local = f != null ? vault.LocalVersion(f) : -1;
                if (f != null && local >= 0 && !LocalIsCurrent(f, local) && local > 0) local = -1;
                string full = f != null ? vault.FilePath(f) : path.Replace('\\', '/');
                Set(r, "Edmrip_FileID", (string)f?.Attribute("ID") ?? "0");
                Set(r, "Edmrip_FolderID", (string)f?.Attribute("Folder") ?? "0");
                Set(r, "Edmrip_FileName", Path.GetFileName(full));
                Set(r, "Edmrip_FoundPath", Path.GetDirectoryName(full) ?? "");
                Set(r, "Edmrip_VersionLocal", local.ToString(CultureInfo.InvariantCulture));
                Set(r, "Edmrip_VersionAttached", attached.ToString(CultureInfo.InvariantCulture));
                Set(r, "Edmrip_CheckGet", (f != null && attached > 0 && local != attached && !LockedByMe(f)) ? "True" : "False");
                return r;
            }

            void VersionContent(IXPlmDocument c, bool latestOnly)
            {
                XElement f = FileOf(c, out string p);
                if (f == null) { Add(Details(null, p)); return; }
                int wanted = latestOnly ? 0 : Int(F(c, "Version"));
                var seen = new HashSet<XElement> { f };
                Add(Item(f, p, wanted > 0 && vault.VersionOf(f, wanted) != null ? wanted : vault.Latest(f)));
                var queue = new Queue<XElement>(new[] { f });
                while (queue.Count > 0)
                    foreach (var (x, path, _) in References(queue.Dequeue()))
                        if (x == null) Add(Item(null, path, 0));
                        else if (seen.Add(x)) { Add(Item(x, null, vault.Latest(x))); queue.Enqueue(x); }
            }

            IXPlmDocument SetVersionContent(IXPlmDocument c)
            {
                XElement f = FileOf(c, out string p);
                ITable items = T(c, "IEdmRefItems");
                var rows = items?.FieldCollectionTable?.Cast<IFieldCollection>().ToList();
                if (rows == null)
                {
                    rows = new List<IFieldCollection>();
                    if (f != null)
                    {
                        var row = new CFieldCollectionClass();
                        row.AddField("FileID", (string)f.Attribute("ID"));
                        row.AddField("Edmrip_VersionAttached", module == "setlatestversionscontent" ? "0" : F(c, "Version"));
                        row.AddField("Edmrip_CheckGet", "True");
                        rows.Add(row);
                    }
                }
                foreach (IFieldCollection row in rows)
                {
                    if (!Bool(row.getItemByName2("Edmrip_CheckGet"), false)) continue;
                    var rowDoc = new CXPlmDocumentClass();
                    int id = Int(row.getItemByName2("Edmrip_FileID"));
                    if (id <= 0) id = Int(row.getItemByName2("FileID"));
                    string rp = row.getItemByName2("Edmrip_FoundPath").Length > 0 ? Path.Combine(row.getItemByName2("Edmrip_FoundPath"), row.getItemByName2("Edmrip_FileName")) : row.getItemByName2("ModelFullName");
                    if (id > 0) Set(rowDoc, "FileID", id.ToString(CultureInfo.InvariantCulture));
                    Set(rowDoc, "ModelFullName", rp);
                    XElement x = FileOf(rowDoc, out _);
                    if (x == null) { Row("Egflf_GetUnprocessed", null, rp, "The file is not in the vault."); continue; }
                    if (LockedByMe(x)) { Row("Egflf_GetUnprocessed", x, rp, "The file is checked out by you; its local copy is kept."); continue; }
                    int no = Int(row.getItemByName2("Edmrip_VersionAttached"));
                    if (no <= 0 || vault.VersionOf(x, no) == null) no = vault.Latest(x);
                    if (no == 0) { Row("Egflf_GetUnprocessed", x, rp, "The file has no checked-in version yet."); continue; }
                    if (!LocalIsCurrent(x, no)) { Retrieve(x, no); Row("Egflf_GetRetrieved", x, rp, null, no); }
                }
                return Details(f, p);
            }

            IXPlmDocument SerialNumber(IXPlmDocument c)
            {
                string name = F(c, "SerialNumberName");
                if (name.Length == 0) name = F(c, "SerialNumber");
                var r = new CXPlmDocumentClass();
                string format = owner.Prop("PDMPSerialNumberFormat") ?? "{1:D6}";
                Set(r, "SerialNumberName", name);
                Set(r, "SerialNumber", string.Format(CultureInfo.InvariantCulture, format, name, vault.NextSerial(name)));
                Set(r, "ResultID", "0");
                return r;
            }

            IXPlmDocument UpdateBom(IXPlmDocument c)
            {
                XElement f = FileOf(c, out string p);
                if (f == null) return Details(null, p);
                var bom = new XElement("Bom");
                void Walk(IXPlmDocument d, int level)
                {
                    foreach (IXPlmDocument k in d.Children?.Cast<IXPlmDocument>() ?? Enumerable.Empty<IXPlmDocument>())
                    {
                        var row = new XElement("Row", new XAttribute("Level", level));
                        foreach (IField x in k.ParameterList?.FieldCollection?.Cast<IField>() ?? Enumerable.Empty<IField>())
                            if (!(x.Value is IXPlmDocument) && (x.Value == null || x.Value is string || x.Value.GetType().IsPrimitive)) row.Add(new XElement("F", new XAttribute("N", x.Name ?? ""), x.StringValue));
                        bom.Add(row);
                        Walk(k, level + 1);
                    }
                }
                Walk(c, 1);
                f.Elements("Bom").Remove();
                f.Add(bom);
                vault.Dirty = true;
                IXPlmDocument r = Ids(f, p);
                Set(r, "BomRowCount", bom.Elements().Count().ToString(CultureInfo.InvariantCulture));
                Set(r, "ResultID", "0");
                return r;
            }

            IXPlmDocument ComputedBom(IXPlmDocument c)
            {
                XElement f = FileOf(c, out string p);
                IXPlmDocument r = Details(f, p);
                r.Children = new CXPlmDocumentCollectionClass();
                foreach (XElement row in f?.Element("Bom")?.Elements("Row") ?? Enumerable.Empty<XElement>())
                {
                    var d = new CXPlmDocumentClass { Father = r };
                    foreach (XElement x in row.Elements("F")) d.ParameterList.FieldCollection.AddField((string)x.Attribute("N"), x.Value);
                    Set(d, "Level", (string)row.Attribute("Level"));
                    r.Children.Add(d);
                }
                return r;
            }

            IXPlmDocument Dictionary(IXPlmDocument c)
            {
                var r = new CXPlmDocumentClass();
                string name = F(c, "DictionaryName"), action = F(c, "DictionaryAction");
                if (action.Length == 0) action = "Read";
                Set(r, "DictionaryName", name);
                Set(r, "DictionaryAction", action);
                XElement d = vault.Dictionary(name, name.Length > 0 && action.Equals("Update", StringComparison.OrdinalIgnoreCase));
                if (d == null) { Set(r, "ResultID", "1"); Set(r, "Result", "The vault " + vault.Name + " has no dictionary '" + name + "'."); return r; }
                IStructure entries = S(c, "DictionaryEntries");
                if (action.Equals("Update", StringComparison.OrdinalIgnoreCase) && entries?.FieldCollection != null)
                    foreach (IField x in entries.FieldCollection)
                    {
                        d.Elements("Entry").Where(e => string.Equals((string)e.Attribute("Key"), x.Name, StringComparison.OrdinalIgnoreCase)).Remove();
                        d.Add(new XElement("Entry", new XAttribute("Key", x.Name), x.StringValue));
                        vault.Dirty = true;
                    }
                else if (action.Equals("Delete", StringComparison.OrdinalIgnoreCase))
                {
                    if (entries?.FieldCollection == null || entries.FieldCollection.Count == 0) d.Remove();
                    else foreach (IField x in entries.FieldCollection) d.Elements("Entry").Where(e => string.Equals((string)e.Attribute("Key"), x.Name, StringComparison.OrdinalIgnoreCase)).Remove();
                    vault.Dirty = true;
                }
                var s = new CStructureClass { Name = "DictionaryEntries" };
                foreach (XElement e in d.Elements("Entry")) s.FieldCollection.AddField((string)e.Attribute("Key"), e.Value);
                r.ParameterList.StructureCollection.Add(s);
                Set(r, "ResultID", "0");
                Set(r, "Result", "OK");
                return r;
            }

            // ---- dialogs that answer from the request
            static IEnumerable<string> Patterns(string filter)
            {
                if (string.IsNullOrWhiteSpace(filter)) return new[] { "*" };
                string[] parts = filter.Split('|');
                string last = parts.Length > 1 ? string.Join(";", parts.Where((x, i) => i % 2 == 1)) : filter;
                return last.Split(';', ',').Select(x => x.Trim()).Where(x => x.Length > 0);
            }

            static bool Like(string text, string pattern) =>
                System.Text.RegularExpressions.Regex.IsMatch(text ?? "", "^" + System.Text.RegularExpressions.Regex.Escape(pattern).Replace("\\*", ".*").Replace("\\?", ".").Replace("%", ".*") + "$",
                    System.Text.RegularExpressions.RegexOptions.IgnoreCase);

            bool Under(XElement f, XElement folder, bool recursive)
            {
                string fp = (string)vault.FolderById((int)f.Attribute("Folder")).Attribute("Path"), rp = (string)folder.Attribute("Path");
                return string.Equals(fp, rp, StringComparison.OrdinalIgnoreCase) || (recursive && (rp.Length == 0 || fp.StartsWith(rp + "/", StringComparison.OrdinalIgnoreCase)));
            }

            void BrowseFile()
            {
                // No dialog opens. The file is PDMP_BROWSE_FILE, else the request's ModelFullName.
                // Only when that variable is unset and nothing is found is the newest matching
                // file (highest ID) under the folder taken. When the variable names no vault file,
                // the result is empty.
                string pick = Environment.GetEnvironmentVariable("PDMP_BROWSE_FILE");
                XElement f = vault.FileByPath(string.IsNullOrWhiteSpace(pick) ? Own(head, "ModelFullName") : pick);
                if (f == null && string.IsNullOrWhiteSpace(pick))
                {
                    XElement folder = FolderOf(head, false, true) ?? vault.FolderById(1);
                    var pats = Patterns(Own(head, "Filter")).ToList();
                    f = vault.Files.Where(x => Under(x, folder, true) && pats.Any(pt => Like((string)x.Attribute("Name"), pt))).OrderByDescending(x => (int)x.Attribute("ID")).FirstOrDefault();
                }
                if (f != null) Details(f, null, result);
                else { Set(result, "ModelFullName", ""); Set(result, "ResultID", "1"); Set(result, "Result", "No file fits the filter."); }
            }

            void Search()
            {
                IStructure tokens = head.ParameterList.getStructure("Tokens"), sp = head.ParameterList.getStructure("SearchParameter");
                bool recursive = Bool(tokens?.getFieldByName("Edmstok_Recursive")?.StringValue, true);
                string name = sp?.getFieldByName("Edmstok_Name")?.StringValue;
                if (string.IsNullOrEmpty(name)) name = "*";
                string dflt = Own(head, "DefaultFolder");
                XElement folder = (dflt.Length > 0 ? vault.FolderByPath(vault.Rel(dflt) != null ? dflt : Path.Combine(vault.Dir, dflt.Replace('\\', '/'))) : null) ?? vault.FolderById(1);
                var conditions = sp?.FieldCollection?.Cast<IField>().Where(x => !x.Name.StartsWith("Edmstok_", StringComparison.OrdinalIgnoreCase) && x.StringValue.Length > 0).ToList() ?? new List<IField>();
                foreach (XElement f in vault.Files.Where(x => Under(x, folder, recursive) && Like((string)x.Attribute("Name"), name)
                    && conditions.All(cnd => Like(Vault.Var(x, cnd.Name) ?? "", cnd.StringValue))).OrderBy(x => vault.FilePath(x), StringComparer.OrdinalIgnoreCase).ToList())
                    Add(Details(f, null));
            }
        }
    }
}
