// Stand-in for SOLIDWORKS PDM's EPDM.Interop.epdm (not the real product): the vault's state.
// A vault is a folder on disk (the "vault view"). Its sub-folders are the vault folders; the files in them are the
// local copies. What the vault keeps besides (IDs, versions, check-out state, card variables, workflow states,
// references, dictionaries, serial numbers) lives in the hidden sub-folder ".epdm": "vault.xml" and the stored
// versions "versions/<file ID>/<version>". One state per vault folder is shared by all vault objects of a process.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Xml.Linq;

namespace EPDM.Interop.epdm
{
    /// <summary>
    /// Keeps the vault's records in memory as plain record classes and mirrors them to disk. Open
    /// gives one VaultStore per normalized root path, filled from vault.xml, and Save rewrites that
    /// whole file from the current dictionaries and lists. A single NextId counter numbers folders,
    /// users, files and variables alike; it starts at 2 because ID 1 is the vault root, and a
    /// folder gets its ID the first time its directory is looked up. AddFile and the creation of a
    /// new folder or user save at once, while StoreVersion, Lock, CheckIn, UndoLock, ChangeState
    /// and Variable change only memory, so their callers must call Save. Open, Lock and CheckIn
    /// report failures by throwing a COMException built by EdmErr.Ex, while AddFile returns its
    /// error code in err.
    /// </summary>
    internal sealed class HistRec { public EdmHistoryType Type; public int Version; public string User = ""; public string Comment = ""; public DateTime Date; public string Data = ""; }
    internal sealed class RefRec { public int ChildId; public int Quantity; public string Configuration = ""; }
    internal sealed class VarDef { public int Id; public string Name; public EdmVariableType Type; public string BlockName; public string AttributeName; public string Extensions; }
    internal sealed class TransRec { public string From; public string Name; public string To; }
    internal sealed class SerNoRec { public string Format; public int Counter; }
    internal sealed class DictRec { public SortedDictionary<string, string> Strings = new SortedDictionary<string, string>(StringComparer.Ordinal); public SortedDictionary<int, string> Longs = new SortedDictionary<int, string>(); }
    internal sealed class BomRec { public int Id; public string Name; public int FileId; public int Version; public string Configuration; public string SheetName; }

    internal sealed class FileRec
    {
        public int Id; public int FolderId; public string Name;
        public int Latest; public int Local;
        public int LockUser; public int LockFolder; public string LockComputer = "";
        public string State = ""; public string Revision = "";
        public List<HistRec> History = new List<HistRec>();
        public Dictionary<string, Dictionary<string, string>> Vars = new Dictionary<string, Dictionary<string, string>>(StringComparer.OrdinalIgnoreCase);
        public List<RefRec> Refs = new List<RefRec>();
    }

    /// <summary>Error codes of the stand-in (GetErrorString gives their texts).</summary>
    internal static class EdmErr
    {
        public const int FileExists = unchecked((int)0x80040101);
        public const int NotInVault = unchecked((int)0x80040102);
        public const int SourceNotFound = unchecked((int)0x80040103);
        public const int LockedByOther = unchecked((int)0x80040104);
        public const int NotLocked = unchecked((int)0x80040105);
        public const int NotLoggedIn = unchecked((int)0x80040106);
        public const int NotFound = unchecked((int)0x80040107);
        public const int BadName = unchecked((int)0x80040108);
        public static readonly Dictionary<int, string[]> Texts = new Dictionary<int, string[]>
        {
            { FileExists, new[] { "E_EDM_FILE_EXISTS", "A file with this name already exists in the folder." } },
            { NotInVault, new[] { "E_EDM_PATH_NOT_IN_VAULT", "The path is not inside the vault." } },
            { SourceNotFound, new[] { "E_EDM_SOURCE_NOT_FOUND", "The source file does not exist." } },
            { LockedByOther, new[] { "E_EDM_FILE_LOCKED_BY_OTHER", "The file is checked out by another user." } },
            { NotLocked, new[] { "E_EDM_FILE_NOT_LOCKED", "The file is not checked out by you." } },
            { NotLoggedIn, new[] { "E_EDM_NOT_LOGGED_IN", "You are not logged in to the vault." } },
            { NotFound, new[] { "E_EDM_NOT_FOUND", "The object was not found in the vault." } },
            { BadName, new[] { "E_EDM_INVALID_NAME", "The name is not valid." } },
        };
        public static COMException Ex(int code, string detail) => new COMException(Texts[code][1] + (string.IsNullOrEmpty(detail) ? "" : " (" + detail + ")"), code);
    }

    internal sealed class VaultStore
    {
        static readonly Dictionary<string, VaultStore> s_stores = new Dictionary<string, VaultStore>(StringComparer.OrdinalIgnoreCase);

        public readonly string Root;
        public readonly string Name;
        public int NextId = 2;
        public readonly Dictionary<int, string> Folders = new Dictionary<int, string>();
        public readonly Dictionary<int, FileRec> Files = new Dictionary<int, FileRec>();
        public readonly Dictionary<string, int> Users = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
        public readonly List<VarDef> Vars = new List<VarDef>();
        public readonly List<TransRec> Transitions = new List<TransRec>();
        public string InitialState = "";
        public readonly Dictionary<string, DictRec> Dicts = new Dictionary<string, DictRec>(StringComparer.OrdinalIgnoreCase);
        public readonly Dictionary<int, Dictionary<string, string>> FolderVars = new Dictionary<int, Dictionary<string, string>>();
        public readonly Dictionary<string, SerNoRec> SerNos = new Dictionary<string, SerNoRec>(StringComparer.OrdinalIgnoreCase);
        public readonly List<BomRec> Boms = new List<BomRec>();

        VaultStore(string root, string name)
        {
            Root = root; Name = name;
            Folders[1] = "";
            Load();
        }

        public static VaultStore Open(string root, string name)
        {
            root = NormalizePath(root);
            lock (s_stores)
            {
                VaultStore s;
                // a vault folder that was emptied and made again (its state file gone) starts afresh
                if (!s_stores.TryGetValue(root, out s) || (s.NextId > 2 && !File.Exists(Path.Combine(s.StateDir, "vault.xml"))))
                {
                    if (!Directory.Exists(root)) throw EdmErr.Ex(EdmErr.NotFound, root);
                    s = new VaultStore(root, string.IsNullOrEmpty(name) ? Path.GetFileName(root) : name);
                    s_stores[root] = s;
                }
                return s;
            }
        }

        /// <summary>Backslashes become the system's separator; the result is a full path without a trailing separator.</summary>
        public static string NormalizePath(string path)
        {
            if (string.IsNullOrEmpty(path)) return path;
            if (Path.DirectorySeparatorChar == '/') path = path.Replace('\\', '/');
            path = Path.GetFullPath(path);
            if (path.Length > 1) path = path.TrimEnd(Path.DirectorySeparatorChar);
            return path.Length == 0 ? Path.DirectorySeparatorChar.ToString() : path;
        }

        string StateDir => Path.Combine(Root, ".epdm");
        public string VersionPath(int fileId, int version) => Path.Combine(StateDir, "versions", fileId.ToString(), version.ToString());

        // ---- paths and folders
        public string RelOf(string fullPath)
        {
            if (string.IsNullOrEmpty(fullPath)) return null;
            string p = NormalizePath(fullPath);
            if (string.Equals(p, Root, StringComparison.OrdinalIgnoreCase)) return "";
            string prefix = Root + Path.DirectorySeparatorChar;
            if (!p.StartsWith(prefix, StringComparison.OrdinalIgnoreCase)) return null;
            string rel = p.Substring(prefix.Length);
            if (rel == ".epdm" || rel.StartsWith(".epdm" + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)) return null;
            return rel;
        }

        public string FolderPath(int folderId) => Folders[folderId].Length == 0 ? Root : Path.Combine(Root, Folders[folderId]);

        /// <summary>The ID of a vault folder (a directory under the vault root); 0 when there is none.</summary>
        public int FolderIdOfRel(string rel)
        {
            if (rel == null) return 0;
            foreach (var kv in Folders) if (string.Equals(kv.Value, rel, StringComparison.OrdinalIgnoreCase)) return kv.Key;
            string full = rel.Length == 0 ? Root : Path.Combine(Root, rel);
            if (!Directory.Exists(full)) return 0;
            int id = NextId++;
            Folders[id] = rel;
            Save();
            return id;
        }

        public int FolderIdOfPath(string fullPath) => FolderIdOfRel(RelOf(fullPath));

        public int ParentFolderId(int folderId)
        {
            string rel = Folders[folderId];
            if (rel.Length == 0) return 0;
            return FolderIdOfRel(Path.GetDirectoryName(rel) ?? "");
        }

        public bool FolderExists(int folderId) => Folders.ContainsKey(folderId) && Directory.Exists(FolderPath(folderId));

        public FileRec FindFile(int folderId, string name) =>
            Files.Values.FirstOrDefault(f => f.FolderId == folderId && string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase));

        public string LocalPath(FileRec f) => Path.Combine(FolderPath(f.FolderId), f.Name);

        public int UserId(string name)
        {
            int id;
            if (!Users.TryGetValue(name, out id)) { id = NextId++; Users[name] = id; Save(); }
            return id;
        }
        public string UserName(int id) => Users.FirstOrDefault(kv => kv.Value == id).Key;

        // ---- file operations
        /// <summary>Adds a file to a vault folder as version 1: copies srcPath (null: a file without content) to the folder.</summary>
        public int AddFile(int folderId, string srcPath, string name, string user, out int err)
        {
            err = 0;
            if (string.IsNullOrEmpty(name) || name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0) { err = EdmErr.BadName; return 0; }
            if (!FolderExists(folderId)) { err = EdmErr.NotInVault; return 0; }
            if (FindFile(folderId, name) != null) { err = EdmErr.FileExists; return 0; }
            string target = Path.Combine(FolderPath(folderId), name);
            if (!string.IsNullOrEmpty(srcPath))
            {
                srcPath = NormalizePath(srcPath);
                if (!File.Exists(srcPath)) { err = EdmErr.SourceNotFound; return 0; }
                if (!string.Equals(srcPath, target, StringComparison.OrdinalIgnoreCase)) File.Copy(srcPath, target, true);
            }
            var f = new FileRec { Id = NextId++, FolderId = folderId, Name = name, State = InitialState ?? "" };
            Files[f.Id] = f;
            StoreVersion(f, string.IsNullOrEmpty(srcPath) ? null : target, user, "");
            f.Local = string.IsNullOrEmpty(srcPath) ? 0 : 1;
            Save();
            return f.Id;
        }

        /// <summary>Keeps the content of localPath (null: empty) as the file's next version.</summary>
        public void StoreVersion(FileRec f, string localPath, string user, string comment)
        {
            int no = f.Latest + 1;
            string vp = VersionPath(f.Id, no);
            Directory.CreateDirectory(Path.GetDirectoryName(vp));
            if (localPath != null && File.Exists(localPath)) File.Copy(localPath, vp, true); else File.WriteAllBytes(vp, new byte[0]);
            f.Latest = no;
            f.Local = no;
            f.History.Add(new HistRec { Type = EdmHistoryType.Edmhist_FileVersion, Version = no, User = user ?? "", Comment = comment ?? "", Date = DateTime.Now, Data = f.State });
        }

        /// <summary>Writes a stored version to targetPath (the local copy when it is the file's own path).</summary>
        public void CopyVersion(FileRec f, int version, string targetPath)
        {
            if (version <= 0 || version > f.Latest) version = f.Latest;
            string dir = Path.GetDirectoryName(targetPath);
            if (!string.IsNullOrEmpty(dir)) Directory.CreateDirectory(dir);
            if (File.Exists(targetPath)) File.SetAttributes(targetPath, FileAttributes.Normal);
            File.Copy(VersionPath(f.Id, version), targetPath, true);
            if (string.Equals(NormalizePath(targetPath), LocalPath(f), StringComparison.OrdinalIgnoreCase)) f.Local = version;
        }

        public void Lock(FileRec f, int userId, int folderId)
        {
            if (f.LockUser != 0 && f.LockUser != userId) throw EdmErr.Ex(EdmErr.LockedByOther, f.Name);
            f.LockUser = userId; f.LockFolder = folderId; f.LockComputer = Environment.MachineName;
            if (f.Local != f.Latest || !File.Exists(LocalPath(f))) CopyVersion(f, f.Latest, LocalPath(f));
        }

        /// <summary>Checks a locked file in: its local copy becomes a new version, then the lock ends unless keepLocked.</summary>
        public void CheckIn(FileRec f, int userId, string comment, bool keepLocked)
        {
            if (f.LockUser != userId) throw EdmErr.Ex(EdmErr.NotLocked, f.Name);
            StoreVersion(f, LocalPath(f), UserName(userId), comment);
            if (!keepLocked) { f.LockUser = 0; f.LockFolder = 0; f.LockComputer = ""; }
        }

        public void UndoLock(FileRec f, bool rollback)
        {
            f.LockUser = 0; f.LockFolder = 0; f.LockComputer = "";
            if (rollback) CopyVersion(f, f.Latest, LocalPath(f));
        }

        public IEnumerable<TransRec> TransitionsFrom(string state) =>
            Transitions.Where(t => string.Equals(t.From, state ?? "", StringComparison.OrdinalIgnoreCase));

        public void ChangeState(FileRec f, TransRec t, string user, string comment)
        {
            f.State = t.To;
            f.History.Add(new HistRec { Type = EdmHistoryType.Edmhist_FileState, Version = f.Latest, User = user ?? "", Comment = comment ?? "", Date = DateTime.Now, Data = t.To });
        }

        public int StateId(string state)
        {
            var names = new List<string>();
            if (!string.IsNullOrEmpty(InitialState)) names.Add(InitialState);
            foreach (var t in Transitions) { names.Add(t.From); names.Add(t.To); }
            names = names.Where(n => !string.IsNullOrEmpty(n)).Distinct(StringComparer.OrdinalIgnoreCase).ToList();
            return names.FindIndex(n => string.Equals(n, state, StringComparison.OrdinalIgnoreCase)) + 1;
        }

        public VarDef Variable(string name, bool create)
        {
            var v = Vars.FirstOrDefault(x => string.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase));
            if (v == null && create)
            {
                v = new VarDef { Id = NextId++, Name = name, Type = EdmVariableType.EdmVarType_Text };
                Vars.Add(v);
            }
            return v;
        }

        // ---- persistence
        static string A(XElement e, string n) => (string)e.Attribute(n) ?? "";
        static int I(XElement e, string n) { int v; int.TryParse((string)e.Attribute(n), out v); return v; }
        static DateTime D(XElement e, string n) { DateTime v; DateTime.TryParse((string)e.Attribute(n), null, System.Globalization.DateTimeStyles.RoundtripKind, out v); return v; }

        void Load()
        {
            string file = Path.Combine(StateDir, "vault.xml");
            if (!File.Exists(file)) return;
            var x = XElement.Load(file);
            NextId = I(x, "nextId");
            InitialState = A(x, "initialState");
            foreach (var e in x.Elements("folder")) Folders[I(e, "id")] = A(e, "path");
            foreach (var e in x.Elements("user")) Users[A(e, "name")] = I(e, "id");
            foreach (var e in x.Elements("variable"))
                Vars.Add(new VarDef { Id = I(e, "id"), Name = A(e, "name"), Type = (EdmVariableType)I(e, "type"), BlockName = (string)e.Attribute("block"), AttributeName = (string)e.Attribute("attribute"), Extensions = (string)e.Attribute("extensions") });
            foreach (var e in x.Elements("transition")) Transitions.Add(new TransRec { From = A(e, "from"), Name = A(e, "name"), To = A(e, "to") });
            foreach (var e in x.Elements("serialNumber")) SerNos[A(e, "name")] = new SerNoRec { Format = A(e, "format"), Counter = I(e, "counter") };
            foreach (var e in x.Elements("bom")) Boms.Add(new BomRec { Id = I(e, "id"), Name = A(e, "name"), FileId = I(e, "file"), Version = I(e, "version"), Configuration = A(e, "cfg"), SheetName = A(e, "sheet") });
            foreach (var e in x.Elements("dictionary"))
            {
                var d = new DictRec();
                foreach (var s in e.Elements("s")) d.Strings[A(s, "key")] = s.Value;
                foreach (var l in e.Elements("l")) d.Longs[I(l, "key")] = l.Value;
                Dicts[A(e, "name")] = d;
            }
            foreach (var e in x.Elements("folderVars"))
                FolderVars[I(e, "folder")] = e.Elements("var").ToDictionary(v => A(v, "name"), v => v.Value, StringComparer.OrdinalIgnoreCase);
            foreach (var e in x.Elements("file"))
            {
                var f = new FileRec
                {
                    Id = I(e, "id"), FolderId = I(e, "folder"), Name = A(e, "name"), Latest = I(e, "latest"), Local = I(e, "local"),
                    LockUser = I(e, "lockUser"), LockFolder = I(e, "lockFolder"), LockComputer = A(e, "lockComputer"), State = A(e, "state"), Revision = A(e, "revision")
                };
                foreach (var h in e.Elements("history")) f.History.Add(new HistRec { Type = (EdmHistoryType)I(h, "type"), Version = I(h, "version"), User = A(h, "user"), Comment = A(h, "comment"), Date = D(h, "date"), Data = A(h, "data") });
                foreach (var c in e.Elements("cfg"))
                    f.Vars[A(c, "name")] = c.Elements("var").ToDictionary(v => A(v, "name"), v => v.Value, StringComparer.OrdinalIgnoreCase);
                foreach (var r in e.Elements("ref")) f.Refs.Add(new RefRec { ChildId = I(r, "child"), Quantity = I(r, "quantity"), Configuration = A(r, "cfg") });
                Files[f.Id] = f;
            }
        }

        public void Save()
        {
            var x = new XElement("vault", new XAttribute("nextId", NextId), new XAttribute("initialState", InitialState ?? ""),
                Folders.Select(kv => new XElement("folder", new XAttribute("id", kv.Key), new XAttribute("path", kv.Value))),
                Users.Select(kv => new XElement("user", new XAttribute("id", kv.Value), new XAttribute("name", kv.Key))),
                Vars.Select(v => new XElement("variable", new XAttribute("id", v.Id), new XAttribute("name", v.Name), new XAttribute("type", (int)v.Type),
                    v.BlockName == null ? null : new XAttribute("block", v.BlockName), v.AttributeName == null ? null : new XAttribute("attribute", v.AttributeName),
                    v.Extensions == null ? null : new XAttribute("extensions", v.Extensions))),
                Transitions.Select(t => new XElement("transition", new XAttribute("from", t.From), new XAttribute("name", t.Name), new XAttribute("to", t.To))),
                SerNos.Select(kv => new XElement("serialNumber", new XAttribute("name", kv.Key), new XAttribute("format", kv.Value.Format), new XAttribute("counter", kv.Value.Counter))),
                Boms.Select(b => new XElement("bom", new XAttribute("id", b.Id), new XAttribute("name", b.Name ?? ""), new XAttribute("file", b.FileId), new XAttribute("version", b.Version),
                    new XAttribute("cfg", b.Configuration ?? ""), new XAttribute("sheet", b.SheetName ?? ""))),
                Dicts.Select(kv => new XElement("dictionary", new XAttribute("name", kv.Key),
                    kv.Value.Strings.Select(s => new XElement("s", new XAttribute("key", s.Key), s.Value ?? "")),
                    kv.Value.Longs.Select(l => new XElement("l", new XAttribute("key", l.Key), l.Value ?? "")))),
                FolderVars.Select(kv => new XElement("folderVars", new XAttribute("folder", kv.Key),
                    kv.Value.Select(v => new XElement("var", new XAttribute("name", v.Key), v.Value ?? "")))),
                Files.Values.Select(f => new XElement("file", new XAttribute("id", f.Id), new XAttribute("folder", f.FolderId), new XAttribute("name", f.Name),
                    new XAttribute("latest", f.Latest), new XAttribute("local", f.Local), new XAttribute("lockUser", f.LockUser), new XAttribute("lockFolder", f.LockFolder),
                    new XAttribute("lockComputer", f.LockComputer ?? ""), new XAttribute("state", f.State ?? ""), new XAttribute("revision", f.Revision ?? ""),
                    f.History.Select(h => new XElement("history", new XAttribute("type", (int)h.Type), new XAttribute("version", h.Version), new XAttribute("user", h.User),
                        new XAttribute("comment", h.Comment), new XAttribute("date", h.Date.ToString("o")), new XAttribute("data", h.Data ?? ""))),
                    f.Vars.Select(c => new XElement("cfg", new XAttribute("name", c.Key), c.Value.Select(v => new XElement("var", new XAttribute("name", v.Key), v.Value ?? "")))),
                    f.Refs.Select(r => new XElement("ref", new XAttribute("child", r.ChildId), new XAttribute("quantity", r.Quantity), new XAttribute("cfg", r.Configuration ?? ""))))));
            Directory.CreateDirectory(StateDir);
            x.Save(Path.Combine(StateDir, "vault.xml"));
        }
    }
}
