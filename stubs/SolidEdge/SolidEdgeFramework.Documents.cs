// Stand-in for the Solid Edge CAD system's interop (SolidEdgeFramework), not the real product: the open documents, read from and written to
// plain text files on disk. The extension gives the kind (.par part, .psm sheet metal, .asm assembly, .dft draft).
// File format of the stand-in: one entry a line; a line naming a .par/.psm/.asm/.dft file (relative to the
// document's folder or absolute) is a linked file (an assembly's occurrence, a draft's model), a line
// "Name=Value" is a custom property, other lines (e.g. "# comment") are ignored.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace SolidEdgeFramework
{
    public class Documents : IEnumerable
    {
        private readonly List<SolidEdgeDocument> _items = new List<SolidEdgeDocument>();
        private int _newCount;

        internal Documents(Application application)
        {
            Application = application;
        }

        public Application Application { get; }
        public int Count => _items.Count;
        internal SolidEdgeDocument ActiveDocument { get; private set; }

        public IEnumerator GetEnumerator() => _items.GetEnumerator();

        /// <summary>
        /// Opens a document from disk and makes it the active one (AfterDocumentOpen, AfterActiveDocumentChange,
        /// then ISEAddInEdgeBarEventsEx.AddPage). A document already open is only activated.
        /// </summary>
        public SolidEdgeDocument Open(string Filename)
        {
            string fullName = OnDisk(Path.GetFullPath(Filename));
            SolidEdgeDocument doc = Find(fullName);
            if (doc != null)
            {
                doc.Activate();
                return doc;
            }
            if (!File.Exists(fullName)) throw new FileNotFoundException("File not found", fullName);
            doc = SolidEdgeDocument.Load(Application, fullName);
            _items.Add(doc);
            ActiveDocument = doc;
            Application.SetEnvironment(Application.EnvironmentOf(doc));
            Application.Raise<ISEApplicationEvents>(s => s.AfterDocumentOpen(doc));
            Application.Raise<ISEApplicationEvents>(s => s.AfterActiveDocumentChange(doc));
            foreach (AddIn addIn in Application.AddIns.Cast<AddIn>().Where(a => a.Connect).ToList())
                addIn.Raise<ISEAddInEdgeBarEventsEx>(s => s.AddPage(doc));
            return doc;
        }

        /// <summary>
        /// Creates a new, unsaved document (FullName "" until SaveAs) and makes it the active one (AfterNewDocumentOpen,
        /// AfterActiveDocumentChange, then ISEAddInEdgeBarEventsEx.AddPage). ProgID: SolidEdge.PartDocument,
        /// SolidEdge.SheetMetalDocument, SolidEdge.AssemblyDocument or SolidEdge.DraftDocument.
        /// </summary>
        public SolidEdgeDocument Add(string ProgID)
        {
            string extension;
            switch (ProgID)
            {
                case "SolidEdge.PartDocument": extension = ".par"; break;
                case "SolidEdge.SheetMetalDocument": extension = ".psm"; break;
                case "SolidEdge.AssemblyDocument": extension = ".asm"; break;
                case "SolidEdge.DraftDocument": extension = ".dft"; break;
                default: throw new ArgumentException("Unknown document ProgID " + ProgID);
            }
            SolidEdgeDocument doc = SolidEdgeDocument.Create(Application, "", extension);
            doc.NewName = doc.GetType().Name.Replace("Document", "") + (++_newCount);
            _items.Add(doc);
            ActiveDocument = doc;
            Application.SetEnvironment(Application.EnvironmentOf(doc));
            Application.Raise<ISEApplicationEvents>(s => s.AfterNewDocumentOpen(doc));
            Application.Raise<ISEApplicationEvents>(s => s.AfterActiveDocumentChange(doc));
            foreach (AddIn addIn in Application.AddIns.Cast<AddIn>().Where(a => a.Connect).ToList())
                addIn.Raise<ISEAddInEdgeBarEventsEx>(s => s.AddPage(doc));
            return doc;
        }

        /// <summary>Stand-in: reads a document from disk without opening it (no window, no events); an open one is returned as it is.</summary>
        public SolidEdgeDocument Read(string Filename)
        {
            string fullName = OnDisk(System.IO.Path.GetFullPath(Filename));
            SolidEdgeDocument doc = Find(fullName);
            if (doc != null) return doc;
            if (!File.Exists(fullName)) throw new FileNotFoundException("File not found", fullName);
            return SolidEdgeDocument.Load(Application, fullName);
        }

        /// <summary>Closes every document without saving.</summary>
        public void Close()
        {
            foreach (SolidEdgeDocument doc in _items.ToList())
                doc.Close(false);
        }

        /// <summary>The full name as the file stands on disk, its folders and name matched whatever their case, as Windows
        /// finds them; the name as given where nothing matches.</summary>
        internal static string OnDisk(string fullName)
        {
            string folder = Path.GetDirectoryName(fullName);
            if (File.Exists(fullName) || Directory.Exists(fullName) || folder == null) return fullName;
            folder = OnDisk(folder);
            string name = Path.GetFileName(fullName);
            return (Directory.Exists(folder) ? Directory.EnumerateFileSystemEntries(folder) : Enumerable.Empty<string>())
                .FirstOrDefault(e => string.Equals(Path.GetFileName(e), name, StringComparison.OrdinalIgnoreCase)) ?? Path.Combine(folder, name);
        }

        internal SolidEdgeDocument Find(string fullName) =>
            _items.FirstOrDefault(d => string.Equals(d.FullName, fullName, StringComparison.OrdinalIgnoreCase));

        internal void Activate(SolidEdgeDocument doc)
        {
            if (ActiveDocument == doc) return;
            ActiveDocument = doc;
            Application.SetEnvironment(Application.EnvironmentOf(doc));
            Application.Raise<ISEApplicationEvents>(s => s.AfterActiveDocumentChange(doc));
        }

        internal void Remove(SolidEdgeDocument doc)
        {
            foreach (AddIn addIn in Application.AddIns.Cast<AddIn>().Where(a => a.Connect).ToList())
                addIn.Raise<ISEAddInEdgeBarEventsEx>(s => s.RemovePage(doc));
            Application.Raise<ISEApplicationEvents>(s => s.BeforeDocumentClose(doc));
            doc.DocumentEvents.Raise<ISEDocumentEvents>(s => s.BeforeClose());
            _items.Remove(doc);
            foreach (AddIn addIn in Application.AddIns.Cast<AddIn>())
                addIn.EdgeBarPages.RemoveAll(p => p.Document == doc);
            if (ActiveDocument != doc) return;
            ActiveDocument = null;
            SolidEdgeDocument next = _items.LastOrDefault();
            if (next != null) Activate(next);
            else Application.SetEnvironment(Application.EnvironmentOf(null));
        }
    }

    /// <summary>Events of one document (ISEDocumentEvents).</summary>
    public class DocumentEvents : EventSource
    {
        internal DocumentEvents() : base(typeof(ISEDocumentEvents))
        {
        }
    }

    /// <summary>A document. Its concrete kind is SolidEdgePart.PartDocument, SheetMetalDocument, SolidEdgeAssembly.AssemblyDocument or SolidEdgeDraft.DraftDocument.</summary>
    public abstract class SolidEdgeDocument
    {
        internal static readonly string[] LinkExtensions = { ".par", ".psm", ".asm", ".dft" };

        protected SolidEdgeDocument(Application application, string fullName)
        {
            Application = application;
            FullName = fullName;
            DocumentEvents = new DocumentEvents();
            SelectSet = new SelectSet(this);
            HighlightSets = new HighlightSets();
        }

        public Application Application { get; }
        public abstract DocumentTypeConstants Type { get; }
        public string FullName { get; private set; }
        public string Name => FullName.Length == 0 ? NewName : System.IO.Path.GetFileName(FullName);
        public string Path => FullName.Length == 0 ? "" : System.IO.Path.GetDirectoryName(FullName);
        public DocumentEvents DocumentEvents { get; }
        public SelectSet SelectSet { get; }
        public HighlightSets HighlightSets { get; }
        public bool ReadOnly => FullName.Length > 0 && new FileInfo(FullName).IsReadOnly;
        internal string NewName { get; set; }
        public bool Dirty { get; set; }

        /// <summary>Stand-in: the document's custom properties (saved with the document).</summary>
        public Dictionary<string, string> CustomProperties { get; } = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        /// <summary>Stand-in: full names of the files the document links (an assembly's occurrences, a draft's models).</summary>
        public List<string> LinkedFiles { get; } = new List<string>();

        public void Activate() => Application.Documents.Activate(this);

        /// <summary>Writes the document under its name; a new document needs SaveAs first.</summary>
        public void Save()
        {
            if (FullName.Length == 0) throw new InvalidOperationException(Name + " has no file yet: use SaveAs");
            SaveAs(FullName);
        }

        /// <summary>Writes the document (BeforeDocumentSave, BeforeSave, AfterSave, AfterDocumentSave); under a new name the document takes that name.</summary>
        public void SaveAs(string NewName)
        {
            Application.Raise<ISEApplicationEvents>(s => s.BeforeDocumentSave(this));
            DocumentEvents.Raise<ISEDocumentEvents>(s => s.BeforeSave());
            string fullName = System.IO.Path.GetFullPath(NewName);
            string folder = System.IO.Path.GetDirectoryName(fullName);
            var lines = new List<string> { "# Solid Edge stand-in document" };
            lines.AddRange(CustomProperties.Select(p => p.Key + "=" + p.Value));
            lines.AddRange(LinkedFiles.Select(f => Relative(folder, f)));
            File.WriteAllLines(fullName, lines);
            FullName = fullName;
            Dirty = false;
            DocumentEvents.Raise<ISEDocumentEvents>(s => s.AfterSave());
            Application.Raise<ISEApplicationEvents>(s => s.AfterDocumentSave(this));
        }

        /// <summary>Closes the document (edge bar RemovePage, BeforeDocumentClose, BeforeClose), saving it first if asked.</summary>
        public void Close(bool SaveChanges = false)
        {
            if (SaveChanges) Save();
            Application.Documents.Remove(this);
        }

        /// <summary>Reads a document from disk; the extension gives its kind.</summary>
        internal static SolidEdgeDocument Load(Application application, string fullName)
        {
            SolidEdgeDocument doc = Create(application, fullName, System.IO.Path.GetExtension(fullName));
            string folder = System.IO.Path.GetDirectoryName(fullName);
            foreach (string raw in File.ReadAllLines(fullName))
            {
                string line = raw.Trim();
                if (line.Length == 0 || line.StartsWith("#")) continue;
                if (LinkExtensions.Contains(System.IO.Path.GetExtension(line).ToLowerInvariant()))
                    doc.LinkedFiles.Add(System.IO.Path.GetFullPath(System.IO.Path.Combine(folder, line.Replace('\\', System.IO.Path.DirectorySeparatorChar))));
                else if (line.Contains("="))
                    doc.CustomProperties[line.Substring(0, line.IndexOf('=')).Trim()] = line.Substring(line.IndexOf('=') + 1).Trim();
            }
            return doc;
        }

        internal static SolidEdgeDocument Create(Application application, string fullName, string extension)
        {
            switch (extension.ToLowerInvariant())
            {
                case ".par": return new SolidEdgePart.PartDocument(application, fullName);
                case ".psm": return new SolidEdgePart.SheetMetalDocument(application, fullName);
                case ".asm": return new SolidEdgeAssembly.AssemblyDocument(application, fullName);
                case ".dft": return new SolidEdgeDraft.DraftDocument(application, fullName);
                default: throw new ArgumentException("Not a Solid Edge document: " + fullName);
            }
        }

        private static string Relative(string folder, string file)
        {
            string prefix = folder.TrimEnd(System.IO.Path.DirectorySeparatorChar) + System.IO.Path.DirectorySeparatorChar;
            return file.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) ? file.Substring(prefix.Length) : file;
        }
    }

    /// <summary>The document's selection; every change raises ISEDocumentEvents.SelectSetChanged.</summary>
    public class SelectSet : IEnumerable
    {
        private readonly SolidEdgeDocument _document;
        private readonly List<object> _items = new List<object>();

        internal SelectSet(SolidEdgeDocument document)
        {
            _document = document;
        }

        public int Count => _items.Count;

        /// <summary>1-based.</summary>
        public object Item(int Index) => _items[Index - 1];

        public IEnumerator GetEnumerator() => _items.GetEnumerator();

        public void Add(object Dispatch)
        {
            _items.Add(Dispatch);
            Changed();
        }

        public void RemoveAll()
        {
            _items.Clear();
            Changed();
        }

        private void Changed() => _document.DocumentEvents.Raise<ISEDocumentEvents>(s => s.SelectSetChanged(this));
    }

    public class HighlightSets
    {
        private readonly List<HighlightSet> _items = new List<HighlightSet>();

        public HighlightSet Add()
        {
            var set = new HighlightSet();
            _items.Add(set);
            return set;
        }
    }

    public class HighlightSet : IEnumerable
    {
        private readonly List<object> _items = new List<object>();

        public void AddItem(object Dispatch) => _items.Add(Dispatch);

        public IEnumerator GetEnumerator() => _items.GetEnumerator();
    }

    /// <summary>An object seen in the context of an occurrence (AssemblyDocument.CreateReference).</summary>
    public class Reference
    {
        internal Reference(object obj, object immediateParent)
        {
            Object = obj;
            ImmediateParent = immediateParent;
        }

        /// <summary>The object referred to.</summary>
        public object Object { get; }
        /// <summary>The occurrence (or reference to it) in whose context the object is seen.</summary>
        public object ImmediateParent { get; }
    }

    public class Window
    {
    }
}
