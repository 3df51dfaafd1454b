// Stand-in for SOLIDWORKS PDM's EPDM.Interop.epdm (not the real product): the vault and its objects.
//
// Vault root: a vault is a folder on disk. The environment variable EPDM_VAULT_ROOT lists the vault views of this
// machine, separated by ';', each "path" or "Name=path" (the name defaults to the folder's name). GetVaultViews
// lists them; LoginAuto(name, hwnd) and Login(user, password, name) open the view of that name, or the folder
// itself when the name is a path to a folder. LoginAuto logs in as the system's user name; Login as the given user
// (the stand-in keeps no passwords). GetVaultNameFromPath gives the name of the view (or open vault) holding a path.
// Only files added to the vault (IEdmBatchAdd, IEdmFolder8.AddFile2) are vault files; every directory below the
// root is a vault folder. Adding makes version 1; checking a checked-out file in makes the next version.
//
// The stand-in's own members (not in the product) to set a vault up, on EdmVault5Class:
//   InitialState, AddTransition(from, name, to)           - the workflow (files start in InitialState)
//   DefineVariable(name, type[, block, attribute, exts])   - card variables (SetVar also defines unknown names)
//   AddSerialNumber(name, format)                          - a serial number generator, format like "SN-{0:0000}"
//   BrowseFolderPath, BrowseFilePaths                      - what the browse dialogs return (null: cancelled)
//   Messages                                               - the texts that MsgBox showed
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace EPDM.Interop.epdm
{
    /// <summary>A position in a list of the stand-in (GetNext... advances it).</summary>
    internal sealed class EdmPos : IEdmPos5
    {
        readonly IList m_List; int m_Index;
        public EdmPos(IList list) { m_List = list; }
        public bool IsNull => m_List == null || m_Index >= m_List.Count;
        public object Next() => IsNull ? null : m_List[m_Index++];
        public static object Next(IEdmPos5 pos) => ((EdmPos)pos).Next();
    }

    internal sealed class EdmStrLst : IEdmStrLst5
    {
        readonly List<string> m_Items;
        public EdmStrLst(IEnumerable<string> items) { m_Items = items.ToList(); }
        public int Count => m_Items.Count;
        public IEdmPos5 GetHeadPosition() => new EdmPos(m_Items);
        public string GetNext(IEdmPos5 poPos) => (string)EdmPos.Next(poPos);
    }

    internal sealed class EdmUser : IEdmUser5
    {
        public EdmUser(EdmVault5Class v, int id, string name) { Vault = v; ID = id; Name = name; }
        public int ID { get; }
        public string Name { get; }
        public EdmObjectType ObjectType => EdmObjectType.EdmObject_User;
        public IEdmVault5 Vault { get; }
    }

    internal sealed class EdmState : IEdmState5
    {
        public EdmState(EdmVault5Class v, int id, string name) { Vault = v; ID = id; Name = name; }
        public int ID { get; }
        public string Name { get; }
        public EdmObjectType ObjectType => EdmObjectType.EdmObject_State;
        public IEdmVault5 Vault { get; }
    }

    public class EdmVault5Class : EdmVault5, IEdmVariableMgr5, IEdmUserMgr5
    {
        public const string VaultRootVariable = "EPDM_VAULT_ROOT";
        internal VaultStore Store;
        internal int UserID;
        internal string UserName;

        public string BrowseFolderPath { get; set; }
        public string[] BrowseFilePaths { get; set; }
        public List<string> Messages { get; } = new List<string>();

        internal VaultStore S { get { if (Store == null) throw EdmErr.Ex(EdmErr.NotLoggedIn, null); return Store; } }

        static List<KeyValuePair<string, string>> Views()
        {
            var result = new List<KeyValuePair<string, string>>();
            string env = Environment.GetEnvironmentVariable(VaultRootVariable);
            if (string.IsNullOrEmpty(env)) return result;
            foreach (string part in env.Split(';'))
            {
                string p = part.Trim();
                if (p.Length == 0) continue;
                int eq = p.IndexOf('=');
                string path = VaultStore.NormalizePath(eq > 0 ? p.Substring(eq + 1) : p);
                result.Add(new KeyValuePair<string, string>(eq > 0 ? p.Substring(0, eq) : Path.GetFileName(path), path));
            }
            return result;
        }

        void Open(string vaultName, string user)
        {
            var view = Views().FirstOrDefault(v => string.Equals(v.Key, vaultName, StringComparison.OrdinalIgnoreCase));
            if (view.Value != null) Store = VaultStore.Open(view.Value, view.Key);
            else if (!string.IsNullOrEmpty(vaultName) && Directory.Exists(VaultStore.NormalizePath(vaultName)))
            {
                string root = VaultStore.NormalizePath(vaultName);
                var named = Views().FirstOrDefault(v => string.Equals(v.Value, root, StringComparison.OrdinalIgnoreCase));
                Store = VaultStore.Open(root, named.Key);
            }
            else throw EdmErr.Ex(EdmErr.NotFound, "vault '" + vaultName + "'");
            UserName = user;
            UserID = Store.UserId(user);
        }

        // ---- IEdmVault5
        public string Name => Store?.Name;
        public bool IsLoggedIn => Store != null && UserName != null;
        public IEdmFolder5 RootFolder => Store == null ? null : new EdmFolder(this, 1);
        public void Login(string bsUserName, string bsPassword, string bsVaultName) => Open(bsVaultName, bsUserName);
        public void LoginAuto(string bsVaultName, int hParentWnd) => Open(bsVaultName, Environment.UserName);

        public string GetVaultNameFromPath(string bsPath)
        {
            string p = VaultStore.NormalizePath(bsPath);
            foreach (var v in Views())
                if (string.Equals(p, v.Value, StringComparison.OrdinalIgnoreCase) || p.StartsWith(v.Value + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase))
                    return v.Key;
            return Store != null && Store.RelOf(p) != null ? Store.Name : null;
        }

        public IEdmFile5 GetFileFromPath(string bsPath, out IEdmFolder5 ppoRetParentFolder)
        {
            ppoRetParentFolder = null;
            string rel = S.RelOf(bsPath);
            if (string.IsNullOrEmpty(rel)) return null;
            int folderId = S.FolderIdOfRel(Path.GetDirectoryName(rel) ?? "");
            if (folderId == 0) return null;
            var f = S.FindFile(folderId, Path.GetFileName(rel));
            if (f == null) return null;
            ppoRetParentFolder = new EdmFolder(this, folderId);
            return new EdmFile(this, f.Id);
        }

        public IEdmFolder5 GetFolderFromPath(string bsPath)
        {
            int id = S.FolderIdOfPath(bsPath);
            return id == 0 ? null : new EdmFolder(this, id);
        }

        public IEdmObject5 GetObject(EdmObjectType eType, int lObjectID)
        {
            switch (eType)
            {
                case EdmObjectType.EdmObject_File: return S.Files.ContainsKey(lObjectID) ? new EdmFile(this, lObjectID) : null;
                case EdmObjectType.EdmObject_Folder: return S.FolderExists(lObjectID) ? new EdmFolder(this, lObjectID) : null;
                case EdmObjectType.EdmObject_User:
                    string n = S.UserName(lObjectID);
                    return n == null ? null : new EdmUser(this, lObjectID, n);
                default: return null;
            }
        }

        public IEdmFolder5 BrowseForFolder(int hParentWnd, string bsCaption) =>
            string.IsNullOrEmpty(BrowseFolderPath) ? null : GetFolderFromPath(BrowseFolderPath);

        /// <summary>
        /// The filter, default extension, default file name, default folder, caption and browse
        /// flags are all ignored, and no dialog appears. The product's file dialog applies these
        /// arguments.
        /// </summary>
        public IEdmStrLst5 BrowseForFile(int hParentWnd, int lEdmBrowseFlags, string bsFilter, string bsDefaultExtension, string bsDefaultFileName, string bsDefaultFolder, string bsCaption) =>
            BrowseFilePaths == null ? null : new EdmStrLst(BrowseFilePaths);

        public IEdmSearch5 CreateSearch() => new EdmSearch(this);

        public IEdmDictionary5 GetDictionary(string bsName, bool bCreateIfNotFound)
        {
            if (!S.Dicts.ContainsKey(bsName))
            {
                if (!bCreateIfNotFound) return null;
                S.Dicts[bsName] = new DictRec();
                S.Save();
            }
            return new EdmDictionary(this, bsName);
        }

        public void GetErrorString(int hCode, out string pbsDescription, out string pbsKey)
        {
            string[] t;
            if (EdmErr.Texts.TryGetValue(hCode, out t)) { pbsKey = t[0]; pbsDescription = t[1]; }
            else { pbsKey = ""; pbsDescription = string.Format("Unknown error 0x{0:X8}", hCode); }
        }

        /// <summary>The stand-in reports version 30.0.</summary>
        public void GetVersion(ref int plMajor, ref int plMinor) { plMajor = 30; plMinor = 0; }

        public EdmMBoxResult MsgBox(int hParentWnd, string bsMessage, EdmMBoxType eType, string bsCaption)
        {
            Messages.Add(bsMessage);
            Console.Error.WriteLine("[{0}] {1}", bsCaption, bsMessage);
            return EdmMBoxResult.EdmMbr_OK;
        }

        // ---- IEdmVault7..10
        public object CreateUtility(EdmUtility eType)
        {
            switch (eType)
            {
                case EdmUtility.EdmUtil_BatchGet: return new EdmBatchGet(this);
                case EdmUtility.EdmUtil_BatchUnlock: return new EdmBatchUnlock(this);
                case EdmUtility.EdmUtil_BatchAdd: return new EdmBatchAdd(this);
                case EdmUtility.EdmUtil_AddCustomRefs: return new EdmAddCustomRefs(this);
                case EdmUtility.EdmUtil_BatchList:
                case EdmUtility.EdmUtil_BatchListing: return new EdmBatchListing(this);
                case EdmUtility.EdmUtil_ClearLocalCache: return new EdmClearLocalCache(this);
                case EdmUtility.EdmUtil_BatchChangeState: return new EdmBatchChangeState(this);
                case EdmUtility.EdmUtil_SerNoGen: return new EdmSerNoGen(this);
                case EdmUtility.EdmUtil_BomMgr: return new EdmBomMgr(this);
                case EdmUtility.EdmUtil_History: return new EdmHistory(this);
                default: throw new NotSupportedException(eType.ToString());
            }
        }

        public void GetVaultViews(out EdmViewInfo[] ppoViews, bool bOnlyLoggedIn)
        {
            var views = Views();
            if (bOnlyLoggedIn) views = views.Where(v => Store != null && string.Equals(v.Value, Store.Root, StringComparison.OrdinalIgnoreCase)).ToList();
            ppoViews = views.Select(v => new EdmViewInfo { mbsVaultName = v.Key, mbsPath = v.Value }).ToArray();
        }

        /// <summary>Card views are windows of the PDM client: the stand-in's card view only keeps what it is told.</summary>
        public IEdmCardView63 CreateCardViewEx2(ref EdmCardViewParams poParams, object poCallback)
        {
            if (!S.Files.ContainsKey(poParams.mlFileID)) throw EdmErr.Ex(EdmErr.NotFound, "file " + poParams.mlFileID);
            return new EdmCardView(poParams);
        }

        // ---- IEdmVariableMgr5 / IEdmUserMgr5
        public IEdmPos5 GetFirstVariablePosition() => new EdmPos(S.Vars.Select(v => new EdmVariable(v)).ToList());
        public IEdmVariable5 GetNextVariable(IEdmPos5 poPos) => (IEdmVariable5)EdmPos.Next(poPos);
        public IEdmVariable5 GetVariable(ref object poNameOrID)
        {
            object key = poNameOrID;
            var v = key is string s ? S.Variable(s, false) : S.Vars.FirstOrDefault(x => x.Id == Convert.ToInt32(key));
            return v == null ? null : new EdmVariable(v);
        }
        public IEdmUser5 GetLoggedInUser() => IsLoggedIn ? new EdmUser(this, UserID, UserName) : null;

        // ---- the stand-in's own set-up members
        public string InitialState { get => S.InitialState; set { S.InitialState = value ?? ""; S.Save(); } }

        public void AddTransition(string fromState, string transitionName, string toState)
        {
            S.Transitions.Add(new TransRec { From = fromState ?? "", Name = transitionName, To = toState ?? "" });
            S.Save();
        }

        public void DefineVariable(string name, EdmVariableType type, string blockName = null, string attributeName = null, string extensions = null)
        {
            var v = S.Variable(name, true);
            v.Type = type; v.BlockName = blockName; v.AttributeName = attributeName; v.Extensions = extensions;
            S.Save();
        }

        public void AddSerialNumber(string name, string format)
        {
            S.SerNos[name] = new SerNoRec { Format = format, Counter = 0 };
            S.Save();
        }
    }

    internal sealed class EdmVariable : IEdmVariable5
    {
        readonly VarDef m_Def;
        public EdmVariable(VarDef d) { m_Def = d; }
        public int ID => m_Def.Id;
        public string Name => m_Def.Name;
        public int Flags => 0;
        public EdmVariableType VariableType => m_Def.Type;
        public IEdmPos5 GetFirstAttributePosition(string bsExtension)
        {
            var list = new List<EdmAttribute>();
            if (!string.IsNullOrEmpty(m_Def.AttributeName) && (string.IsNullOrEmpty(bsExtension) ||
                (m_Def.Extensions ?? "").ToLower().Split(',').Contains(bsExtension.ToLower().TrimStart('.'))))
                list.Add(new EdmAttribute { BlockName = m_Def.BlockName ?? "", Name = m_Def.AttributeName, Extensions = m_Def.Extensions ?? "" });
            return new EdmPos(list);
        }
        public IEdmAttribute5 GetNextAttribute(IEdmPos5 poPos) => (IEdmAttribute5)EdmPos.Next(poPos);
    }

    internal sealed class EdmAttribute : IEdmAttribute5
    {
        public string BlockName { get; set; }
        public string Name { get; set; }
        public string Extensions { get; set; }
    }

    internal sealed class EdmFolder : IEdmFolder8, IEdmEnumeratorVariable8
    {
        readonly EdmVault5Class m_Vault;
        public EdmFolder(EdmVault5Class v, int id) { m_Vault = v; ID = id; }
        VaultStore S => m_Vault.S;
        public int ID { get; }
        public string Name => ID == 1 ? S.Name : Path.GetFileName(S.Folders[ID]);
        public EdmObjectType ObjectType => EdmObjectType.EdmObject_Folder;
        public IEdmVault5 Vault => m_Vault;
        public string LocalPath => S.FolderPath(ID);
        public IEdmFolder5 ParentFolder { get { int p = S.ParentFolderId(ID); return p == 0 ? null : new EdmFolder(m_Vault, p); } }

        public IEdmFolder5 AddFolder(int hParentWnd, string bsFolderName, object poCallback)
        {
            if (string.IsNullOrEmpty(bsFolderName) || bsFolderName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0) throw EdmErr.Ex(EdmErr.BadName, bsFolderName);
            string path = Path.Combine(LocalPath, bsFolderName);
            Directory.CreateDirectory(path);
            return m_Vault.GetFolderFromPath(path);
        }

        public void DeleteFile(int hParentWnd, int lFileID, bool bDeleteLocalCopy)
        {
            FileRec f;
            if (!S.Files.TryGetValue(lFileID, out f) || f.FolderId != ID) throw EdmErr.Ex(EdmErr.NotFound, "file " + lFileID);
            if (f.LockUser != 0 && f.LockUser != m_Vault.UserID) throw EdmErr.Ex(EdmErr.LockedByOther, f.Name);
            string local = S.LocalPath(f);
            if (bDeleteLocalCopy && File.Exists(local)) File.Delete(local);
            foreach (var other in S.Files.Values) other.Refs.RemoveAll(r => r.ChildId == lFileID);
            S.Files.Remove(lFileID);
            string versions = Path.GetDirectoryName(S.VersionPath(lFileID, 1));
            if (Directory.Exists(versions)) Directory.Delete(versions, true);
            S.Save();
        }

        public IEdmCard5 GetCard(string bsExtension) => new EdmCard(m_Vault, bsExtension);

        /// <summary>The stand-in keeps no permissions: a logged-in user has every right on the vault's files.</summary>
        public bool HasRightsEx(int lEdmRightFlags, int lFileID) => m_Vault.IsLoggedIn && (lFileID == 0 || S.Files.ContainsKey(lFileID));

        public IEdmPos5 GetFirstFilePosition() => new EdmPos(S.Files.Values.Where(f => f.FolderId == ID).OrderBy(f => f.Name).Select(f => new EdmFile(m_Vault, f.Id)).ToList());
        public IEdmFile5 GetNextFile(IEdmPos5 poPos) => (IEdmFile5)EdmPos.Next(poPos);
        public IEdmPos5 GetFirstSubFolderPosition() =>
            new EdmPos(Directory.GetDirectories(LocalPath).Select(d => m_Vault.GetFolderFromPath(d)).Where(f => f != null).OrderBy(f => f.Name).ToList());
        public IEdmFolder5 GetNextSubFolder(IEdmPos5 poPos) => (IEdmFolder5)EdmPos.Next(poPos);

        public int AddFile2(int hParentWnd, string bsSrcPath, out int plEdmAddErrorCode, string bsNewName, int lEdmAddFlags)
        {
            string name = string.IsNullOrEmpty(bsNewName) ? Path.GetFileName(VaultStore.NormalizePath(bsSrcPath) ?? "") : Path.GetFileName(VaultStore.NormalizePath(bsNewName));
            return S.AddFile(ID, string.IsNullOrEmpty(bsSrcPath) ? null : bsSrcPath, name, m_Vault.UserName, out plEdmAddErrorCode);
        }

        // folder card variables
        Dictionary<string, string> Vars { get { Dictionary<string, string> d; if (!S.FolderVars.TryGetValue(ID, out d)) S.FolderVars[ID] = d = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase); return d; } }
        public bool GetVar(string bsVarName, string bsCfgName, out object poRetValue)
        {
            string v; bool found = Vars.TryGetValue(bsVarName, out v);
            poRetValue = v;
            return found;
        }
        /// <summary>
        /// bOnlyIfPartOfCard and the configuration name are ignored, so the value is stored even
        /// for a variable that is on no card. The product skips such a write when bOnlyIfPartOfCard
        /// is true.
        /// </summary>
        public void SetVar(string bsVarName, string bsCfgName, ref object poValue, bool bOnlyIfPartOfCard)
        {
            S.Variable(bsVarName, true);
            Vars[bsVarName] = poValue == null ? "" : Convert.ToString(poValue, System.Globalization.CultureInfo.InvariantCulture);
        }
        public void Flush() => S.Save();
        public void CloseFile(bool bFlush) { if (bFlush) S.Save(); }
    }

    internal sealed class EdmFile : IEdmFile7, IEdmEnumeratorVersion5
    {
        readonly EdmVault5Class m_Vault;
        public EdmFile(EdmVault5Class v, int id) { m_Vault = v; ID = id; }
        VaultStore S => m_Vault.S;
        internal FileRec R { get { FileRec f; if (!S.Files.TryGetValue(ID, out f)) throw EdmErr.Ex(EdmErr.NotFound, "file " + ID); return f; } }
        public int ID { get; }
        public string Name => R.Name;
        public EdmObjectType ObjectType => EdmObjectType.EdmObject_File;
        public IEdmVault5 Vault => m_Vault;
        public string CurrentRevision => R.Revision;
        public IEdmState5 CurrentState => string.IsNullOrEmpty(R.State) ? null : new EdmState(m_Vault, S.StateId(R.State), R.State);
        public int CurrentVersion => R.Latest;
        public bool IsLocked => R.LockUser != 0;
        public string LockPath => IsLocked ? S.LocalPath(R) : "";
        public IEdmUser5 LockedByUser => IsLocked ? new EdmUser(m_Vault, R.LockUser, S.UserName(R.LockUser)) : null;
        public int LockedByUserID => R.LockUser;
        public IEdmFolder5 LockedInFolder => IsLocked ? new EdmFolder(m_Vault, R.LockFolder) : null;
        public int LockedInFolderID => R.LockFolder;
        public string LockedOnComputer => IsLocked ? R.LockComputer : "";

        public IEdmEnumeratorVariable5 GetEnumeratorVariable(string bsCompoundDocPath) => new EdmFileVariables(m_Vault, ID);
        bool HasLocal => R.Local > 0 && File.Exists(S.LocalPath(R));
        public DateTime GetLocalFileDate(ref object poPathOrFolderID) => HasLocal ? File.GetLastWriteTime(S.LocalPath(R)) : DateTime.MinValue;
        /// <summary>
        /// lFolderID is ignored: the path is always the one in the file's own folder. The product
        /// gives the file's path in the folder asked for, which differs when a file is shared into
        /// several folders.
        /// </summary>
        public string GetLocalPath(int lFolderID) => S.LocalPath(R);
        public string GetLocalRevisionName(ref object poPathOrFolderID) => HasLocal ? R.Revision : "";
        public int GetLocalVersionNo(ref object poPathOrFolderID) => HasLocal ? R.Local : 0;

        public void LockFile(int lFolderID, int hParentWnd, int lEdmLockFlags) { S.Lock(R, m_Vault.UserID, lFolderID == 0 ? R.FolderId : lFolderID); S.Save(); }
        public void UnlockFile(int hParentWnd, string bsComment, int lEdmUnlockFlags) { S.CheckIn(R, m_Vault.UserID, bsComment, false); S.Save(); }
        public void UndoLockFile(int hParentWnd, bool bRollbackLocalFile) { S.UndoLock(R, bRollbackLocalFile); S.Save(); }

        /// <summary>
        /// Both arguments are ignored. The tree always starts at level 0 with a count of 1 and
        /// shows the references as they stand now, whereas the product builds the tree for the
        /// requested version.
        /// </summary>
        public IEdmReference5 GetReferenceTree(int lParentFolderID, int lVersion) => new EdmReference(m_Vault, ID, 0, 1, "");

        public void RenameEx(int hParentWnd, string bsNewName, int lEdmRenameFlags)
        {
            var f = R;
            if (string.IsNullOrEmpty(bsNewName) || bsNewName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0) throw EdmErr.Ex(EdmErr.BadName, bsNewName);
            if (f.LockUser != 0 && f.LockUser != m_Vault.UserID) throw EdmErr.Ex(EdmErr.LockedByOther, f.Name);
            var other = S.FindFile(f.FolderId, bsNewName);
            if (other != null && other != f) throw EdmErr.Ex(EdmErr.FileExists, bsNewName);
            string oldPath = S.LocalPath(f);
            f.Name = bsNewName;
            if (File.Exists(oldPath)) File.Move(oldPath, S.LocalPath(f));
            S.Save();
        }

        /// <summary>
        /// The layout, version number, configuration and flags are all ignored here. The product
        /// computes the BOM from the named layout for that version and configuration.
        /// </summary>
        public IEdmBomView GetComputedBOM(object oBomLayoutNameOrID, int lVersionNo, string bsConfiguration, int lEdmBomFlags) => new EdmBomView(m_Vault, ID);
        public void GetDerivedBOMs(out EdmBomInfo[] ppoDerivedBOMs) =>
            ppoDerivedBOMs = S.Boms.Where(b => b.FileId == ID).Select(b => new EdmBomInfo { mlBomID = b.Id, mbsBomName = b.Name, mlFileID = b.FileId, mlVersion = b.Version }).ToArray();

        // versions
        public int VersionCount => R.Latest;
        public void GetFileCopy(int hParentWnd, ref object poVersionNo, ref object poPathOrFolderID, int lEdmGetFlags, string bsNewName)
        {
            int version = poVersionNo == null ? 0 : Convert.ToInt32(poVersionNo);
            string target = poPathOrFolderID is string p && p.Length > 0 ? VaultStore.NormalizePath(p) : S.FolderPath(R.FolderId);
            if (Directory.Exists(target) || (poPathOrFolderID is string q && (q.EndsWith("\\") || q.EndsWith("/"))))
                target = Path.Combine(target, string.IsNullOrEmpty(bsNewName) ? R.Name : bsNewName);
            S.CopyVersion(R, version, target);
            if ((lEdmGetFlags & (int)EdmGetFlag.EdmGet_MakeReadOnly) != 0) File.SetAttributes(target, FileAttributes.ReadOnly);
            S.Save();
        }
    }

    /// <summary>Card variables of a file, kept per configuration ("" is the file's own card, "@").</summary>
    internal sealed class EdmFileVariables : IEdmEnumeratorVariable8
    {
        readonly EdmVault5Class m_Vault; readonly int m_FileId;
        public EdmFileVariables(EdmVault5Class v, int fileId) { m_Vault = v; m_FileId = fileId; }
        internal static string Cfg(string cfg) => string.IsNullOrEmpty(cfg) ? "@" : cfg;
        FileRec R => m_Vault.S.Files[m_FileId];
        public bool GetVar(string bsVarName, string bsCfgName, out object poRetValue)
        {
            poRetValue = Get(R, bsVarName, bsCfgName);
            return poRetValue != null;
        }
        internal static string Get(FileRec f, string name, string cfg)
        {
            Dictionary<string, string> d; string v;
            if (f.Vars.TryGetValue(Cfg(cfg), out d) && d.TryGetValue(name, out v)) return v;
            if (Cfg(cfg) != "@" && f.Vars.TryGetValue("@", out d) && d.TryGetValue(name, out v)) return v;
            return null;
        }
        /// <summary>
        /// bOnlyIfPartOfCard is ignored, so the value is stored even for a variable that is on no
        /// card of the file. The product skips such writes when that argument is true.
        /// </summary>
        public void SetVar(string bsVarName, string bsCfgName, ref object poValue, bool bOnlyIfPartOfCard)
        {
            m_Vault.S.Variable(bsVarName, true);
            Dictionary<string, string> d;
            if (!R.Vars.TryGetValue(Cfg(bsCfgName), out d)) R.Vars[Cfg(bsCfgName)] = d = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            d[bsVarName] = poValue == null ? "" : Convert.ToString(poValue, System.Globalization.CultureInfo.InvariantCulture);
        }
        public void Flush() => m_Vault.S.Save();
        public void CloseFile(bool bFlush) { if (bFlush) m_Vault.S.Save(); }
    }

    /// <summary>A data card: one edit control per variable of the vault.</summary>
    internal sealed class EdmCard : IEdmCard5
    {
        readonly EdmVault5Class m_Vault;
        public EdmCard(EdmVault5Class v, string ext) { m_Vault = v; Name = ext ?? ""; }
        /// <summary>
        /// Every card has the ID 1 and the same controls, whatever extension it was asked for. In
        /// the product, a card and its ID depend on the card designed for that file extension or
        /// folder.
        /// </summary>
        public int ID => 1;
        public string Name { get; }
        public EdmObjectType ObjectType => EdmObjectType.EdmObject_Unknown;
        public IEdmVault5 Vault => m_Vault;
        /// <summary>
        /// The controls are one per vault variable, in the order the variables were defined,
        /// numbered from 1. They come from the vault's variable list, not from a designed card
        /// layout, so adding a variable adds a control to every card.
        /// </summary>
        public IEdmPos5 GetFirstControlPosition() => new EdmPos(m_Vault.S.Vars.Select((v, i) => new EdmCardControl(i + 1, v)).ToList());
        public IEdmCardControl5 GetNextControl(IEdmPos5 poPos) => (IEdmCardControl5)EdmPos.Next(poPos);
    }

    internal sealed class EdmCardControl : IEdmCardControl6
    {
        readonly VarDef m_Var;
        public EdmCardControl(int id, VarDef v) { ID = id; m_Var = v; }
        public int ID { get; }
        public string Name => m_Var.Name;
        public int VariableID => m_Var.Id;
        public EdmCtrlType ControlType => m_Var.Type == EdmVariableType.EdmVarType_Bool ? EdmCtrlType.EdmCtrl_CheckBox
            : m_Var.Type == EdmVariableType.EdmVarType_Date ? EdmCtrlType.EdmCtrl_Date : EdmCtrlType.EdmCtrl_Edit;
    }

    internal sealed class EdmCardView : IEdmCardView63
    {
        public EdmCardViewParams Params;
        public bool Visible;
        public EdmCardView(EdmCardViewParams p) { Params = p; }
        public void SetFocus(ref object poControl) { }
        public void Update(EdmCardViewUpdateType eType, ref object poData) { }
        public void ShowWindow(bool bShow) { Visible = bShow; }
    }

    internal sealed class EdmDictionary : IEdmDictionary5
    {
        readonly EdmVault5Class m_Vault; readonly string m_Name;
        public EdmDictionary(EdmVault5Class v, string name) { m_Vault = v; m_Name = name; }
        DictRec D { get { DictRec d; if (!m_Vault.S.Dicts.TryGetValue(m_Name, out d)) throw EdmErr.Ex(EdmErr.NotFound, "dictionary " + m_Name); return d; } }
        public IEdmPos5 StringGetFirstPosition() => new EdmPos(D.Strings.ToList());
        public void StringGetNextAssoc(IEdmPos5 poPos, out string pbsKey, out string pbsValue)
        {
            var kv = (KeyValuePair<string, string>)EdmPos.Next(poPos);
            pbsKey = kv.Key; pbsValue = kv.Value;
        }
        public bool StringGetAt(string bsKey, out string pbsValue) => D.Strings.TryGetValue(bsKey, out pbsValue);
        public void StringSetAt(string bsKey, string bsValue) { D.Strings[bsKey ?? ""] = bsValue; m_Vault.S.Save(); }
        public void StringRemoveAt(string bsKey) { D.Strings.Remove(bsKey ?? ""); m_Vault.S.Save(); }
        public IEdmPos5 LongGetFirstPosition() => new EdmPos(D.Longs.ToList());
        public void LongGetNextAssoc(IEdmPos5 poPos, out int plKey, out string pbsValue)
        {
            var kv = (KeyValuePair<int, string>)EdmPos.Next(poPos);
            plKey = kv.Key; pbsValue = kv.Value;
        }
        public void LongSetAt(int lKey, string bsValue) { D.Longs[lKey] = bsValue; m_Vault.S.Save(); }
        public void LongRemoveAt(int lKey) { D.Longs.Remove(lKey); m_Vault.S.Save(); }
        public void RemoveDictionary() { m_Vault.S.Dicts.Remove(m_Name); m_Vault.S.Save(); }
    }

    /// <summary>A reference of a parent file to a child file (custom references, set with IEdmAddCustomRefs).</summary>
    internal sealed class EdmReference : IEdmReference10
    {
        readonly EdmVault5Class m_Vault; readonly int m_FileId;
        public EdmReference(EdmVault5Class v, int fileId, int level, int count, string cfg) { m_Vault = v; m_FileId = fileId; Level = level; RefCount = count; RefConfiguration = cfg ?? ""; }
        FileRec R => m_Vault.S.Files[m_FileId];
        public string Name => R.Name;
        public string FoundPath => m_Vault.S.LocalPath(R);
        public IEdmFile5 File => new EdmFile(m_Vault, m_FileId);
        public IEdmFolder5 Folder => new EdmFolder(m_Vault, R.FolderId);
        public string ReferencedAs => R.Name;
        public string RefConfiguration { get; }
        public int VersionLocal { get { object o = null; return File.GetLocalVersionNo(ref o); } }
        public int VersionRef => R.Latest;
        public int RefCount { get; }
        public int Level { get; }

        /// <summary>
        /// The project name, bTop and the reference flags are ignored; only bRecursive changes
        /// which children are returned. In the product, the flags also select which references are
        /// listed.
        /// </summary>
        public IEdmPos5 GetFirstChildPosition(ref string pbsProjectName, bool bTop, bool bRecursive, int lEdmRefFlags)
        {
            var list = new List<IEdmReference5>();
            Children(m_FileId, Level, bRecursive, list, new HashSet<int> { m_FileId });
            return new EdmPos(list);
        }
        void Children(int fileId, int level, bool recursive, List<IEdmReference5> list, HashSet<int> path)
        {
            foreach (var r in m_Vault.S.Files[fileId].Refs.Where(r => m_Vault.S.Files.ContainsKey(r.ChildId)))
            {
                list.Add(new EdmReference(m_Vault, r.ChildId, level + 1, r.Quantity, r.Configuration));
                if (recursive && path.Add(r.ChildId)) { Children(r.ChildId, level + 1, true, list, path); path.Remove(r.ChildId); }
            }
        }
        public IEdmReference5 GetNextChild(IEdmPos5 poPos) => (IEdmReference5)EdmPos.Next(poPos);

        /// <summary>
        /// lVersion is ignored: parents are found from the references stored now, not from those of
        /// the requested version as the product does.
        /// </summary>
        public IEdmPos5 GetFirstParentPosition(int lVersion, bool bRecursive)
        {
            var list = new List<IEdmReference5>();
            Parents(m_FileId, Level, bRecursive, list, new HashSet<int> { m_FileId });
            return new EdmPos(list);
        }
        void Parents(int fileId, int level, bool recursive, List<IEdmReference5> list, HashSet<int> path)
        {
            foreach (var p in m_Vault.S.Files.Values)
                foreach (var r in p.Refs.Where(r => r.ChildId == fileId))
                {
                    list.Add(new EdmReference(m_Vault, p.Id, level + 1, r.Quantity, r.Configuration));
                    if (recursive && path.Add(p.Id)) { Parents(p.Id, level + 1, true, list, path); path.Remove(p.Id); }
                }
        }
        public IEdmReference5 GetNextParent(IEdmPos5 poPos) => (IEdmReference5)EdmPos.Next(poPos);
    }
}
