// Stand-in for SOLIDWORKS PDM's EPDM.Interop.epdm (not the real product): the vault's utilities
// (IEdmVault7.CreateUtility) and its search. Dialogs of the PDM client (ShowDlg) are confirmed as they stand;
// progress callbacks are not called.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace EPDM.Interop.epdm
{
    /// <summary>
    /// Implements the vault's utility objects over the in-memory store that each one reaches
    /// through m_Vault.S. The batch get, check-in and change-state objects follow one call order:
    /// add files, then CreateTree, then ShowDlg, then the commit method, then GetFileList.
    /// CreateTree builds the items and their Check properties. The commit method changes the store,
    /// sets each item's Result bits and saves. GetFileList then returns only the items whose Result
    /// shares a bit with the requested flags. Search follows the same pattern: GetFirstResult
    /// gathers every match at once, and GetNextResult hands the matches out one by one.
    /// </summary>
    internal sealed class EdmRefItem : IEdmRefItem
    {
        public readonly Dictionary<EdmRefItemProperty, object> Props = new Dictionary<EdmRefItemProperty, object>();
        public int FileId => Convert.ToInt32(Props[EdmRefItemProperty.Edmrip_FileID]);
        public int FolderId => Convert.ToInt32(Props[EdmRefItemProperty.Edmrip_FolderID]);
        public bool Check(EdmRefItemProperty p) { object v; return Props.TryGetValue(p, out v) && Convert.ToBoolean(v); }
        public int Result;
        public int Version;
        public void GetProperty(EdmRefItemProperty eProperty, out object poValue) { Props.TryGetValue(eProperty, out poValue); }
        public void SetProperty(EdmRefItemProperty eProperty, object oValue) { Props[eProperty] = oValue; }

        public static EdmRefItem Of(VaultStore s, FileRec f, int folderId, int version)
        {
            var i = new EdmRefItem { Version = version <= 0 || version > f.Latest ? f.Latest : version };
            i.Props[EdmRefItemProperty.Edmrip_FileID] = f.Id;
            i.Props[EdmRefItemProperty.Edmrip_FileName] = f.Name;
            i.Props[EdmRefItemProperty.Edmrip_FoundPath] = s.FolderPath(f.FolderId);
            i.Props[EdmRefItemProperty.Edmrip_FolderID] = folderId == 0 ? f.FolderId : folderId;
            i.Props[EdmRefItemProperty.Edmrip_VersionLatest] = f.Latest;
            i.Props[EdmRefItemProperty.Edmrip_VersionLocal] = f.Local;
            i.Props[EdmRefItemProperty.Edmrip_VersionGet] = i.Version;
            i.Props[EdmRefItemProperty.Edmrip_LockUser] = f.LockUser == 0 ? "" : s.UserName(f.LockUser);
            return i;
        }

        public EdmSelectionObject Selection(VaultStore s)
        {
            FileRec f;
            s.Files.TryGetValue(FileId, out f);
            return new EdmSelectionObject
            {
                mbsPath = f == null ? Path.Combine((string)Props[EdmRefItemProperty.Edmrip_FoundPath], (string)Props[EdmRefItemProperty.Edmrip_FileName]) : s.LocalPath(f),
                mlID = FileId, mlProjectID = FolderId, mlGetVersion = Version, mlLatestVersion = f?.Latest ?? 0, mlLocalVersion = f?.Local ?? 0
            };
        }
    }

    internal sealed class EdmSelectionList : IEdmSelectionList6
    {
        readonly List<EdmSelectionObject> m_Items;
        public EdmSelectionList(IEnumerable<EdmSelectionObject> items) { m_Items = items.ToList(); }
        public int Count => m_Items.Count;
        public IEdmPos5 GetHeadPosition() => new EdmPos(m_Items);
        public void GetNext2(IEdmPos5 poPos, out EdmSelectionObject poSel) => poSel = (EdmSelectionObject)EdmPos.Next(poPos);
    }

    /// <summary>Common part of the batch utilities: a selection of vault files, built into a tree of items.</summary>
    internal abstract class EdmBatchBase : IEdmRefItemContainer
    {
        protected readonly EdmVault5Class m_Vault;
        protected readonly List<EdmSelItem2> m_Selection = new List<EdmSelItem2>();
        protected List<EdmRefItem> m_Items = new List<EdmRefItem>();
        protected EdmBatchBase(EdmVault5Class v) { m_Vault = v; }
        protected VaultStore S => m_Vault.S;

        public void AddSelection(EdmVault5 poVault, ref EdmSelItem[] ppoSelection)
        {
            if (ppoSelection == null) return;
            foreach (var s in ppoSelection) m_Selection.Add(new EdmSelItem2 { mlID = s.mlDocID, mlParentID = s.mlProjID, meType = EdmObjectType.EdmObject_File });
        }

        /// <summary>The selected files, and (with references) the files they reference that pass the filter.</summary>
        protected void BuildTree(bool withReferences, Func<FileRec, bool> referenceFilter)
        {
            m_Items = new List<EdmRefItem>();
            var seen = new HashSet<int>();
            foreach (var sel in m_Selection)
            {
                FileRec f;
                if (!S.Files.TryGetValue(sel.mlID, out f) || !seen.Add(f.Id)) continue;
                m_Items.Add(EdmRefItem.Of(S, f, sel.mlParentID, sel.mlVersion));
                if (withReferences) AddChildren(f, seen, referenceFilter);
            }
        }

        void AddChildren(FileRec parent, HashSet<int> seen, Func<FileRec, bool> filter)
        {
            foreach (var r in parent.Refs)
            {
                FileRec c;
                if (!S.Files.TryGetValue(r.ChildId, out c) || !filter(c) || !seen.Add(c.Id)) continue;
                m_Items.Add(EdmRefItem.Of(S, c, 0, 0));
                AddChildren(c, seen, filter);
            }
        }

        public void GetItems(EdmRefItemType eType, out object[] ppoItems) => ppoItems = m_Items.Cast<object>().ToArray();

        public IEdmSelectionList5 GetFileList(int lFlags) => new EdmSelectionList(m_Items.Where(i => (i.Result & lFlags) != 0).Select(i => i.Selection(S)));
    }

    internal sealed class EdmBatchGet : EdmBatchBase, IEdmBatchGet
    {
        int m_Flags;
        public EdmBatchGet(EdmVault5Class v) : base(v) { }

        public void AddSelectionEx(EdmVault5 poVault, int lFileID, int lFolderID, object oVersionOrRevision)
        {
            int version;
            if (!int.TryParse(Convert.ToString(oVersionOrRevision), out version)) version = 0;
            m_Selection.Add(new EdmSelItem2 { mlID = lFileID, mlParentID = lFolderID, meType = EdmObjectType.EdmObject_File, mlVersion = version });
        }

        public void CreateTree(int hParentWnd, int lEdmGetCmdFlags)
        {
            m_Flags = lEdmGetCmdFlags;
            BuildTree((m_Flags & (int)EdmGetCmdFlags.Egcf_SkipReferences) == 0, f => true);
            foreach (var i in m_Items)
            {
                i.Props[EdmRefItemProperty.Edmrip_CheckGet] = true;
                i.Props[EdmRefItemProperty.Edmrip_CheckLock] = (m_Flags & (int)EdmGetCmdFlags.Egcf_Lock) != 0;
            }
        }

        /// <summary>
        /// Returns true without showing anything, so the items keep the Check values that
        /// CreateTree gave them. In the PDM API, ShowDlg opens the batch dialog and returns false
        /// when the user cancels.
        /// </summary>
        public bool ShowDlg(int hParentWnd) => true;

        /// <summary>Writes the chosen version of each item to its local copy (not over a file checked out by this user), then checks it out if asked.</summary>
        public void GetFiles(int hParentWnd, object poCallback)
        {
            foreach (var i in m_Items)
            {
                var f = S.Files[i.FileId];
                i.Result = (int)EdmGetFileListFlag.EdmGetFileListFlag_HasPermission;
                bool get = i.Check(EdmRefItemProperty.Edmrip_CheckGet), lk = i.Check(EdmRefItemProperty.Edmrip_CheckLock);
                if (!get && !lk) { i.Result |= (int)EdmGetFileListFlag.Egflf_GetUnprocessed; continue; }
                if (lk && f.LockUser != 0 && f.LockUser != m_Vault.UserID)
                {
                    i.Result |= (int)(EdmGetFileListFlag.EdmGetFileListFlag_HasConflict | EdmGetFileListFlag.Egflf_GetFailed);
                    continue;
                }
                if (get && f.LockUser != m_Vault.UserID)
                {
                    S.CopyVersion(f, i.Version, S.LocalPath(f));
                    i.Result |= (int)(EdmGetFileListFlag.EdmGetFileListFlag_Downloaded | EdmGetFileListFlag.Egflf_GetRetrieved);
                }
                if (lk)
                {
                    S.Lock(f, m_Vault.UserID, i.FolderId);
                    i.Result |= (int)EdmGetFileListFlag.Egflf_GetLocked;
                }
            }
            S.Save();
        }
    }

    internal sealed class EdmBatchUnlock : EdmBatchBase, IEdmBatchUnlock2
    {
        public EdmBatchUnlock(EdmVault5Class v) : base(v) { }
        public string Comment { get; set; } = "";

        public void CreateTree(int hParentWnd, int lEdmUnlockBuildTreeFlags, object poCallback)
        {
            int fl = lEdmUnlockBuildTreeFlags;
            BuildTree((fl & (int)EdmUnlockBuildTreeFlags.Eubtf_SkipReferences) == 0, f => f.LockUser == m_Vault.UserID);
            foreach (var i in m_Items)
            {
                i.Props[EdmRefItemProperty.Edmrip_CheckUnlock] = true;
                i.Props[EdmRefItemProperty.Edmrip_CheckUndoLock] = (fl & (int)EdmUnlockBuildTreeFlags.Eubtf_UndoLockDefault) != 0;
                i.Props[EdmRefItemProperty.Edmrip_CheckKeepLocked] = (fl & (int)EdmUnlockBuildTreeFlags.Eubtf_KeepLockedDefault) != 0;
                i.Props[EdmRefItemProperty.Edmrip_CheckRemoveLocalCopy] = (fl & (int)EdmUnlockBuildTreeFlags.Eubtf_RemoveLocalCopyDefault) != 0;
            }
        }

        /// <summary>
        /// Always true with no dialog, so the Check values from CreateTree stand. The PDM check-in
        /// dialog can be cancelled, which gives false.
        /// </summary>
        public bool ShowDlg(int hParentWnd) => true;

        /// <summary>Checks each item in as a new version with Comment, or undoes its check-out (CheckUndoLock).</summary>
        public void UnlockFiles(int hParentWnd, object poCallback)
        {
            foreach (var i in m_Items)
            {
                var f = S.Files[i.FileId];
                i.Result = (int)EdmUnlockFileListFlag.EdmUnlockFileListFlag_HasPermission;
                if (f.LockUser != m_Vault.UserID)
                {
                    i.Result |= (int)(EdmUnlockFileListFlag.EdmUnlockFileListFlag_HasConflict | EdmUnlockFileListFlag.Euflf_GetUnprocessed);
                    continue;
                }
                if (i.Check(EdmRefItemProperty.Edmrip_CheckUndoLock))
                {
                    S.UndoLock(f, true);
                    i.Result |= (int)EdmUnlockFileListFlag.Euflf_GetUndoLocked;
                }
                else if (i.Check(EdmRefItemProperty.Edmrip_CheckUnlock))
                {
                    bool keep = i.Check(EdmRefItemProperty.Edmrip_CheckKeepLocked);
                    S.CheckIn(f, m_Vault.UserID, Comment, keep);
                    i.Result |= (int)(keep ? EdmUnlockFileListFlag.Euflf_GetKeptLocked : EdmUnlockFileListFlag.Euflf_GetUnlocked);
                }
                else { i.Result |= (int)EdmUnlockFileListFlag.Euflf_GetUnprocessed; continue; }
                if (i.Check(EdmRefItemProperty.Edmrip_CheckRemoveLocalCopy) && f.LockUser == 0)
                {
                    string p = S.LocalPath(f);
                    if (File.Exists(p)) { File.SetAttributes(p, FileAttributes.Normal); File.Delete(p); }
                    f.Local = 0;
                }
            }
            S.Save();
        }
    }

    internal sealed class EdmBatchAdd : IEdmBatchAdd2
    {
        readonly EdmVault5Class m_Vault;
        readonly List<string[]> m_Files = new List<string[]>();   // source, destination folder as given, name
        public EdmBatchAdd(EdmVault5Class v) { m_Vault = v; }

        public void AddFileFromPathToPath(string bsSrcPath, string bsDestFolder, int lEdmAddFlags, string bsNewName, int lParam) =>
            m_Files.Add(new[] { bsSrcPath, bsDestFolder, string.IsNullOrEmpty(bsNewName) ? Path.GetFileName(VaultStore.NormalizePath(bsSrcPath)) : bsNewName });

        /// <summary>
        /// Always true and shows nothing. The PDM add dialog lets the user cancel, which returns
        /// false.
        /// </summary>
        public bool ShowDlg(int hParentWnd, int lEdmAddFileDlgFlags, string bsCaption, string bsText) => true;

        /// <summary>The files to add: Edmrip_FileID is -1 for a file not yet in the vault.</summary>
        public void GetItems(EdmRefItemType eType, out object[] ppoItems)
        {
            var s = m_Vault.S;
            ppoItems = m_Files.Select(a =>
            {
                int folderId = s.FolderIdOfPath(a[1]);
                var existing = folderId == 0 ? null : s.FindFile(folderId, a[2]);
                var i = new EdmRefItem();
                i.Props[EdmRefItemProperty.Edmrip_FileID] = existing?.Id ?? -1;
                i.Props[EdmRefItemProperty.Edmrip_FileName] = a[2];
                i.Props[EdmRefItemProperty.Edmrip_FoundPath] = a[1];
                i.Props[EdmRefItemProperty.Edmrip_FolderID] = folderId;
                i.Props[EdmRefItemProperty.Edmrip_VersionLatest] = existing?.Latest ?? 0;
                i.Props[EdmRefItemProperty.Edmrip_VersionLocal] = existing?.Local ?? 0;
                i.Props[EdmRefItemProperty.Edmrip_CheckAdd] = existing == null;
                return (object)i;
            }).ToArray();
        }

        /// <summary>Adds the files (a missing destination folder inside the vault is created); returns how many were added.</summary>
        public int CommitAdd(int hParentWnd, ref EdmFileInfo[] ppoAddedFiles, int lEdmAddFlags, object poCallback)
        {
            var s = m_Vault.S;
            var result = new List<EdmFileInfo>();
            int added = 0;
            foreach (var a in m_Files)
            {
                var info = new EdmFileInfo { mbsPath = Path.Combine(a[1] ?? "", a[2] ?? "") };
                if (s.RelOf(a[1]) != null) Directory.CreateDirectory(VaultStore.NormalizePath(a[1]));
                int folderId = s.FolderIdOfPath(a[1]);
                int err;
                int id = s.AddFile(folderId, a[0], a[2], m_Vault.UserName, out err);
                info.mhResult = err;
                if (err == 0) { info.mlFileID = id; info.mlFolderID = folderId; added++; }
                result.Add(info);
            }
            m_Files.Clear();
            ppoAddedFiles = result.ToArray();
            return added;
        }
    }

    internal sealed class EdmAddCustomRefs : IEdmAddCustomRefs2
    {
        readonly EdmVault5Class m_Vault;
        readonly Dictionary<int, List<KeyValuePair<string, int>>> m_Refs = new Dictionary<int, List<KeyValuePair<string, int>>>();
        public EdmAddCustomRefs(EdmVault5Class v) { m_Vault = v; }

        public void AddReferencesPath2(int lParentFileID, ref string[] ppoPaths, ref int[] ppoQuantities)
        {
            List<KeyValuePair<string, int>> list;
            if (!m_Refs.TryGetValue(lParentFileID, out list)) m_Refs[lParentFileID] = list = new List<KeyValuePair<string, int>>();
            for (int i = 0; ppoPaths != null && i < ppoPaths.Length; i++)
                list.Add(new KeyValuePair<string, int>(ppoPaths[i], ppoQuantities != null && i < ppoQuantities.Length ? ppoQuantities[i] : 1));
        }

        /// <summary>References from the clipboard are a client feature: the parent is listed with the references it has.</summary>
        public void AddReferencesClipboard(int lParentFileID) { }
        public void CreateTree(int lEdmCreateReferenceFlags) { }
        /// <summary>
        /// Always true with no dialog, unlike the PDM API, where the references dialog can be
        /// cancelled.
        /// </summary>
        public bool ShowDlg(int hParentWnd) => true;

        /// <summary>Sets each listed parent's custom references to its list; false when a path is no vault file.</summary>
        public bool CreateReferences()
        {
            var s = m_Vault.S;
            bool ok = true;
            foreach (var kv in m_Refs)
            {
                FileRec parent;
                if (!s.Files.TryGetValue(kv.Key, out parent)) { ok = false; continue; }
                var refs = new List<RefRec>();
                foreach (var p in kv.Value)
                {
                    IEdmFolder5 folder;
                    var child = m_Vault.GetFileFromPath(p.Key, out folder);
                    if (child == null) { ok = false; continue; }
                    refs.Add(new RefRec { ChildId = child.ID, Quantity = p.Value });
                }
                parent.Refs = refs;
            }
            m_Refs.Clear();
            s.Save();
            return ok;
        }

        /// <summary>
        /// Empty in this stub. In the PDM API this opens the dialog for editing the files'
        /// references.
        /// </summary>
        public void ShowEditReferencesDlg(ref int[] ppoFileIDs, int hParentWnd) { }
    }

    internal sealed class EdmBatchListing : IEdmBatchListing3
    {
        readonly EdmVault5Class m_Vault;
        readonly List<Tuple<int, string, int, string>> m_Files = new List<Tuple<int, string, int, string>>(); // id, path, param, configuration
        List<string> m_Columns = new List<string>();
        public EdmBatchListing(EdmVault5Class v) { m_Vault = v; }

        /// <summary>
        /// The date argument is dropped in every overload, so each entry reflects the file's latest
        /// data. The PDM API uses the date to pick the version that was current then.
        /// </summary>
        public void AddFile(int lFileID, DateTime oDate, int lParam) => AddFileCfg(lFileID, oDate, lParam, "", 0);
        public void AddFile(string bsPath, DateTime oDate, int lParam) => AddFileCfg(bsPath, oDate, lParam, "", 0);
        public void AddFile(int lFileID, DateTime oDate, int lParam, int lFlags) => AddFileCfg(lFileID, oDate, lParam, "", lFlags);
        public void AddFile(string bsPath, DateTime oDate, int lParam, int lFlags) => AddFileCfg(bsPath, oDate, lParam, "", lFlags);
        public void AddFileCfg(int lFileID, DateTime oDate, int lParam, string bsConfiguration, int lEdmListCfgFlags) => m_Files.Add(Tuple.Create(lFileID, (string)null, lParam, bsConfiguration));
        public void AddFileCfg(string bsPath, DateTime oDate, int lParam, string bsConfiguration, int lEdmListCfgFlags) => m_Files.Add(Tuple.Create(0, bsPath, lParam, bsConfiguration));

        public void CreateList(string bsColumns, ref EdmListCol[] ppoColumns) => CreateListEx(bsColumns, 0, ref ppoColumns, null);

        /// <summary>bsColumns: variable names separated by line feeds.</summary>
        public void CreateListEx(string bsColumns, int lEdmCreateListExFlags, ref EdmListCol[] ppoColumns, object poCallback)
        {
            m_Columns = (bsColumns ?? "").Split('\n').Select(c => c.Trim()).Where(c => c.Length > 0).ToList();
            var s = m_Vault.S;
            ppoColumns = m_Columns.Select((c, i) => new EdmListCol { mbsCaption = c, mlColumnID = s.Variable(c, false)?.Id ?? -(i + 1) }).ToArray();
        }

        /// <summary>One entry per added file, in the order added (a file not in the vault gives an entry with file ID 0).</summary>
        public void GetFiles(ref EdmListFile[] ppoFiles)
        {
            var s = m_Vault.S;
            ppoFiles = m_Files.Select(t =>
            {
                FileRec f = null;
                if (t.Item2 == null) s.Files.TryGetValue(t.Item1, out f);
                else { IEdmFolder5 folder; var o = m_Vault.GetFileFromPath(t.Item2, out folder); if (o != null) f = s.Files[o.ID]; }
                var e = new EdmListFile { mlParam = t.Item3, mbsLockComputer = "", mbsLockPath = "", mbsLockUser = "", mbsRevisionName = "", mbsFilename = "" };
                if (f == null) { e.moColumnData = m_Columns.Select(c => (object)null).ToArray(); e.moCurrentState.mbsStateName = ""; return e; }
                e.mlFileID = f.Id; e.mlFolderID = f.FolderId; e.mbsFilename = f.Name;
                e.mlLatestVersion = f.Latest;
                e.mlLocalVersion = f.Local > 0 && File.Exists(s.LocalPath(f)) ? f.Local : 0;
                e.mbsRevisionName = f.Revision;
                if (f.LockUser != 0) { e.mbsLockUser = s.UserName(f.LockUser); e.mbsLockComputer = f.LockComputer; e.mbsLockPath = s.LocalPath(f); }
                e.moCurrentState = new EdmListState { mlStateID = s.StateId(f.State), mbsStateName = f.State };
                e.moColumnData = m_Columns.Select(c => (object)EdmFileVariables.Get(f, c, t.Item4)).ToArray();
                return e;
            }).ToArray();
        }
    }

    internal sealed class EdmClearLocalCache : IEdmClearLocalCache3
    {
        readonly EdmVault5Class m_Vault;
        readonly HashSet<int> m_Files = new HashSet<int>();
        public EdmClearLocalCache(EdmVault5Class v) { m_Vault = v; }

        public void AddFolder(string bsFolderPath, bool bRecursive)
        {
            var s = m_Vault.S;
            string rel = s.RelOf(bsFolderPath);
            if (rel == null) return;
            string prefix = rel.Length == 0 ? "" : rel + Path.DirectorySeparatorChar;
            foreach (var f in s.Files.Values)
            {
                string fr = s.Folders.ContainsKey(f.FolderId) ? s.Folders[f.FolderId] : null;
                if (fr == null) continue;
                if (string.Equals(fr, rel, StringComparison.OrdinalIgnoreCase) || (bRecursive && fr.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) && prefix.Length <= fr.Length))
                    m_Files.Add(f.Id);
            }
        }

        public void AddFileByPath(string bsPath)
        {
            IEdmFolder5 folder;
            var f = m_Vault.GetFileFromPath(bsPath, out folder);
            if (f != null) m_Files.Add(f.ID);
        }

        /// <summary>Removes the local copies of the listed files that are not checked out.</summary>
        public void CommitClear(object poCallback)
        {
            var s = m_Vault.S;
            foreach (int id in m_Files)
            {
                FileRec f;
                if (!s.Files.TryGetValue(id, out f) || f.LockUser != 0) continue;
                string p = s.LocalPath(f);
                if (File.Exists(p)) { File.SetAttributes(p, FileAttributes.Normal); File.Delete(p); }
                f.Local = 0;
            }
            m_Files.Clear();
            s.Save();
        }
    }

    internal sealed class EdmBatchChangeState : IEdmBatchChangeState4
    {
        readonly EdmVault5Class m_Vault;
        readonly List<int[]> m_Files = new List<int[]>();
        readonly Dictionary<int, int> m_Result = new Dictionary<int, int>();
        string m_Transition;
        public EdmBatchChangeState(EdmVault5Class v) { m_Vault = v; }
        public string Comment { get; set; } = "";

        public void AddFile(int lFileID, int lFolderID)
        {
            if (!m_Files.Any(f => f[0] == lFileID)) m_Files.Add(new[] { lFileID, lFolderID });
        }

        IEnumerable<FileRec> Files => m_Files.Where(f => m_Vault.S.Files.ContainsKey(f[0])).Select(f => m_Vault.S.Files[f[0]]);

        public void GetAvailableTransitionList(out EdmChangeStateTransitionInfo[] ppoTransitions)
        {
            var s = m_Vault.S;
            ppoTransitions = Files.SelectMany(f => s.TransitionsFrom(f.State)).GroupBy(t => t.Name, StringComparer.OrdinalIgnoreCase)
                .Select(g => new EdmChangeStateTransitionInfo { moName = g.Key, mbsToStateName = g.First().To, mlTransitionID = s.Transitions.IndexOf(g.First()) + 1 }).ToArray();
        }

        public bool CreateTree(string bsTransitionName)
        {
            m_Transition = bsTransitionName;
            return Files.Any(f => Find(f) != null);
        }

        TransRec Find(FileRec f) => m_Vault.S.TransitionsFrom(f.State).FirstOrDefault(t => string.Equals(t.Name, m_Transition, StringComparison.OrdinalIgnoreCase));

        /// <summary>
        /// Returns true and shows nothing. The PDM state-change dialog returns false when the user
        /// cancels.
        /// </summary>
        public bool ShowDlg(int hParentWnd) => true;

        /// <summary>Moves each file along the chosen transition; a checked-out file or one without that transition fails.</summary>
        public void ChangeState(int hParentWnd, object poCallback)
        {
            var s = m_Vault.S;
            foreach (var f in Files)
            {
                int r = (int)EdmChangeStateFileListFlag.EdmChangeStateFileListFlag_HasPermission;
                var t = Find(f);
                if (f.LockUser != 0) r |= (int)(EdmChangeStateFileListFlag.EdmChangeStateFileListFlag_HasConflict | EdmChangeStateFileListFlag.EdmChangeStateFileListFlag_Failed);
                else if (t == null) r |= (int)EdmChangeStateFileListFlag.EdmChangeStateFileListFlag_Failed;
                else { s.ChangeState(f, t, m_Vault.UserName, Comment); r |= (int)EdmChangeStateFileListFlag.EdmChangeStateFileListFlag_Succeeded; }
                m_Result[f.Id] = r;
            }
            s.Save();
        }

        public IEdmSelectionList5 GetFileList(int lFlags)
        {
            var s = m_Vault.S;
            return new EdmSelectionList(m_Files.Where(f => m_Result.ContainsKey(f[0]) && (m_Result[f[0]] & lFlags) != 0 && s.Files.ContainsKey(f[0])).Select(f =>
            {
                var r = s.Files[f[0]];
                return new EdmSelectionObject { mbsPath = s.LocalPath(r), mlID = r.Id, mlProjectID = f[1], mlGetVersion = r.Latest, mlLatestVersion = r.Latest, mlLocalVersion = r.Local };
            }));
        }
    }

    internal sealed class EdmSerNoValue : IEdmSerNoValue
    {
        public string Value { get; set; }
        public int Counter { get; set; }
    }

    internal sealed class EdmSerNoGen : IEdmSerNoGen7
    {
        readonly EdmVault5Class m_Vault;
        public EdmSerNoGen(EdmVault5Class v) { m_Vault = v; }
        public void GetSerialNumberNames(out string[] ppoNames) => ppoNames = m_Vault.S.SerNos.Keys.ToArray();
        public IEdmSerNoValue AllocSerNoValue(string bsSerNoName, int hParentWnd, string bsPath, int lFolderID, int lFileID, int lCfgID, int lVarID)
        {
            SerNoRec r;
            if (!m_Vault.S.SerNos.TryGetValue(bsSerNoName ?? "", out r)) throw EdmErr.Ex(EdmErr.NotFound, "serial number " + bsSerNoName);
            r.Counter++;
            m_Vault.S.Save();
            return new EdmSerNoValue { Counter = r.Counter, Value = string.Format(r.Format, r.Counter) };
        }
    }

    internal sealed class EdmHistory : IEdmHistory
    {
        readonly EdmVault5Class m_Vault;
        readonly List<int> m_Files = new List<int>();
        public EdmHistory(EdmVault5Class v) { m_Vault = v; }
        public void AddFile(int lFileID) => m_Files.Add(lFileID);
        public void GetHistory(ref EdmHistoryItem[] ppoItems, int lEdmHistoryType)
        {
            var s = m_Vault.S;
            ppoItems = m_Files.Where(id => s.Files.ContainsKey(id)).SelectMany(id => s.Files[id].History
                .Where(h => lEdmHistoryType == 0 || ((int)h.Type & lEdmHistoryType) != 0)
                .Select(h => new EdmHistoryItem { meType = h.Type, mlObjectID = id, mlVersion = h.Version, mbsObjectName = s.Files[id].Name, mbsUserName = h.User, mbsComment = h.Comment, moDate = h.Date, mbsData = h.Data }))
                .ToArray();
        }
    }

    internal sealed class EdmSWBomObj : EdmSWBom
    {
        public int IncrementNumber { get; set; }
        public int StartNumber { get; set; }
        public string Name { get; set; }
        public int RefDocID { get; set; }
        public string RefCfgs { get; set; }
        public string SheetName { get; set; }
        public int TableType { get; set; }
        public readonly List<string> Columns = new List<string>();
        public readonly List<object[]> Rows = new List<object[]>();
        public int AddColumn(string bsCaption, int lVariableID) { Columns.Add(bsCaption); return Columns.Count - 1; }
        public void AddRow(object[] poCells) => Rows.Add(poCells);
    }

    internal sealed class EdmBomMgr : IEdmBomMgr3
    {
        readonly EdmVault5Class m_Vault;
        public EdmBomMgr(EdmVault5Class v) { m_Vault = v; }
        public IEdmSWBom CreateEmptySWBom() => new EdmSWBomObj();
        public void AddSWBom(int lFileID, int lFolderID, int lVersion, EdmSWBom poBom)
        {
            var s = m_Vault.S;
            if (!s.Files.ContainsKey(lFileID)) throw EdmErr.Ex(EdmErr.NotFound, "file " + lFileID);
            // Only the BOM's name, sheet name, configurations and target file and version are
            // recorded. The columns and rows added to the object are not kept, unlike the PDM API,
            // which stores the BOM's contents with the file.
            s.Boms.Add(new BomRec { Id = s.NextId++, Name = poBom.Name, FileId = lFileID, Version = lVersion, Configuration = poBom.RefCfgs, SheetName = poBom.SheetName });
            s.Save();
        }
    }

    /// <summary>A computed BOM: the file's references, depth first; columns Name, Quantity, Configuration, Version, State and the card variables.</summary>
    internal sealed class EdmBomView : IEdmBomView
    {
        readonly EdmVault5Class m_Vault; readonly int m_FileId;
        public EdmBomView(EdmVault5Class v, int fileId) { m_Vault = v; m_FileId = fileId; }

        internal List<EdmBomColumn> Columns()
        {
            var cols = new List<EdmBomColumn>();
            foreach (EdmBomColumnType t in new[] { EdmBomColumnType.EdmBomCol_Name, EdmBomColumnType.EdmBomCol_Quantity, EdmBomColumnType.EdmBomCol_Configuration, EdmBomColumnType.EdmBomCol_Version, EdmBomColumnType.EdmBomCol_State })
                cols.Add(new EdmBomColumn { mlColumnID = cols.Count + 1, meType = t, mbsCaption = t.ToString().Substring("EdmBomCol_".Length), mlWidth = 100 });
            foreach (var v in m_Vault.S.Vars)
                cols.Add(new EdmBomColumn { mlColumnID = cols.Count + 1, meType = EdmBomColumnType.EdmBomCol_Variable, mlVariableID = v.Id, mlVariableType = (int)v.Type, mbsCaption = v.Name, mlWidth = 100 });
            return cols;
        }

        public void GetColumns(out EdmBomColumn[] ppoColumns) => ppoColumns = Columns().ToArray();

        public void GetRows(out object[] ppoRows)
        {
            string proj = "";
            var pos = new EdmReference(m_Vault, m_FileId, 0, 1, "").GetFirstChildPosition(ref proj, true, true, 0);
            var rows = new List<object>();
            while (!pos.IsNull) rows.Add(new EdmBomCell(this, (EdmReference)EdmPos.Next(pos)));
            ppoRows = rows.ToArray();
        }

        internal sealed class EdmBomCell : IEdmBomCell
        {
            readonly EdmBomView m_View; readonly EdmReference m_Ref;
            public EdmBomCell(EdmBomView view, EdmReference r) { m_View = view; m_Ref = r; }
            public int GetTreeLevel() => m_Ref.Level;
            public string GetPathName() => m_Ref.FoundPath;
            public int GetItemID() => m_Ref.File.ID;
            public void GetVar(int lColumnID, EdmBomColumnType eType, out object poValue, out object poComputedValue, out string pbsConfiguration, out bool pbReadOnly)
            {
                var s = m_View.m_Vault.S;
                var f = s.Files[m_Ref.File.ID];
                pbsConfiguration = m_Ref.RefConfiguration;
                pbReadOnly = eType != EdmBomColumnType.EdmBomCol_Variable;
                switch (eType)
                {
                    case EdmBomColumnType.EdmBomCol_Name: poValue = f.Name; break;
                    case EdmBomColumnType.EdmBomCol_Quantity: poValue = m_Ref.RefCount; break;
                    case EdmBomColumnType.EdmBomCol_Configuration: poValue = m_Ref.RefConfiguration; break;
                    case EdmBomColumnType.EdmBomCol_Version: poValue = f.Latest; break;
                    case EdmBomColumnType.EdmBomCol_State: poValue = f.State; break;
                    default:
                        var col = m_View.Columns().FirstOrDefault(c => c.mlColumnID == lColumnID);
                        var v = s.Vars.FirstOrDefault(x => x.Id == col.mlVariableID);
                        poValue = v == null ? null : EdmFileVariables.Get(f, v.Name, m_Ref.RefConfiguration);
                        break;
                }
                poComputedValue = poValue;
            }
        }
    }

    internal sealed class EdmSearchResult : IEdmSearchResult5
    {
        public int ID { get; set; }
        public string Name { get; set; }
        public EdmObjectType ObjectType { get; set; }
        public IEdmVault5 Vault { get; set; }
        public int ParentFolderID { get; set; }
        public int Version { get; set; }
        public string Path { get; set; }
    }

    /// <summary>Search by name (wildcards * ? % _; without them the name is a part of the sought name) below a start folder.</summary>
    internal sealed class EdmSearch : IEdmSearch7
    {
        readonly EdmVault5Class m_Vault;
        readonly Dictionary<EdmSearchToken, object> m_Tokens = new Dictionary<EdmSearchToken, object>();
        List<EdmSearchResult> m_Results;
        int m_Next;
        public EdmSearch(EdmVault5Class v) { m_Vault = v; }

        public void SetToken(EdmSearchToken eToken, object oValue) => m_Tokens[eToken] = oValue;
        bool Flag(EdmSearchToken t, bool def) { object v; return m_Tokens.TryGetValue(t, out v) ? Convert.ToBoolean(v) : def; }

        bool Matches(string name)
        {
            object o;
            string pattern = m_Tokens.TryGetValue(EdmSearchToken.Edmstok_Name, out o) ? Convert.ToString(o) : "";
            if (string.IsNullOrEmpty(pattern)) return true;
            if (pattern.IndexOfAny(new[] { '*', '?', '%', '_' }) < 0) return name.IndexOf(pattern, StringComparison.OrdinalIgnoreCase) >= 0;
            string rx = "^" + Regex.Escape(pattern).Replace("\\*", ".*").Replace("%", ".*").Replace("\\?", ".").Replace("_", ".") + "$";
            return Regex.IsMatch(name, rx, RegexOptions.IgnoreCase);
        }

        void Collect(IEdmFolder5 folder, bool recursive, bool files, bool folders)
        {
            if (files)
                for (var p = folder.GetFirstFilePosition(); !p.IsNull;)
                {
                    var f = (EdmFile)folder.GetNextFile(p);
                    if (Matches(f.Name))
                        m_Results.Add(new EdmSearchResult { ID = f.ID, Name = f.Name, ObjectType = EdmObjectType.EdmObject_File, Vault = m_Vault, ParentFolderID = folder.ID, Version = f.CurrentVersion, Path = f.GetLocalPath(folder.ID) });
                }
            for (var p = folder.GetFirstSubFolderPosition(); !p.IsNull;)
            {
                var sub = folder.GetNextSubFolder(p);
                if (folders && Matches(sub.Name))
                    m_Results.Add(new EdmSearchResult { ID = sub.ID, Name = sub.Name, ObjectType = EdmObjectType.EdmObject_Folder, Vault = m_Vault, ParentFolderID = folder.ID, Path = sub.LocalPath });
                if (recursive) Collect(sub, true, files, folders);
            }
        }

        public IEdmSearchResult5 GetFirstResult()
        {
            object o;
            int start = m_Tokens.TryGetValue(EdmSearchToken.Edmstok_StartFolderID, out o) ? Convert.ToInt32(o) : 1;
            var folder = (IEdmFolder5)m_Vault.GetObject(EdmObjectType.EdmObject_Folder, start) ?? m_Vault.RootFolder;
            m_Results = new List<EdmSearchResult>();
            Collect(folder, Flag(EdmSearchToken.Edmstok_Recursive, false), Flag(EdmSearchToken.Edmstok_FindFiles, true), Flag(EdmSearchToken.Edmstok_FindFolders, false));
            m_Next = 0;
            return GetNextResult();
        }

        public IEdmSearchResult5 GetNextResult() => m_Results != null && m_Next < m_Results.Count ? m_Results[m_Next++] : null;

        /// <summary>The PDM client's search tool is host UI: nothing opens.</summary>
        public void LaunchApp(int hParentWnd, string bsSearchName, object oResults, int lFlags) { }
    }
}
