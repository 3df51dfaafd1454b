// Stand-in for the Solid Edge CAD system's interop (SolidEdgeAssembly), not the real product: assembly documents,
// their occurrences (the linked files of the document) and the assembly events.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using SolidEdgeFramework;

namespace SolidEdgeAssembly
{
    public enum seAssemblyEventConstants
    {
        seAssemblyOccurrenceModified = 0,
        seAssemblyOccurrenceReplaced = 1
    }

    public enum seAssemblyChangeEventsConstants
    {
        seAssemblyOccurrenceReplace = 0
    }

    /// <summary>Recompute events of an assembly (AssemblyDocument.AssemblyRecomputeEvents).</summary>
    [Guid("68a45f92-d021-445b-a963-05b3d448dd39")]
    public interface ISEAssemblyRecomputeEvents
    {
        void AfterRecompute(object theDocument);
        void BeforeRecompute(object theDocument);
        void AfterAdd(object theDocument, object Object, ObjectType Type);
        void BeforeDelete(object theDocument, object Object, ObjectType Type);
        void AfterModify(object theDocument, object Object, ObjectType Type, seAssemblyEventConstants ModifyType);
    }

    /// <summary>Change events of an assembly (AssemblyDocument.AssemblyChangeEvents).</summary>
    [Guid("7acf04be-e570-4c3e-8eb5-51be323bca91")]
    public interface ISEAssemblyChangeEvents
    {
        void BeforeChange(object theDocument, object Object, ObjectType Type, seAssemblyChangeEventsConstants ChangeType);
        void AfterChange(object theDocument, object Object, ObjectType Type, seAssemblyChangeEventsConstants ChangeType);
    }

    public class AssemblyRecomputeEvents : EventSource
    {
        internal AssemblyRecomputeEvents() : base(typeof(ISEAssemblyRecomputeEvents))
        {
        }
    }

    public class AssemblyChangeEvents : EventSource
    {
        internal AssemblyChangeEvents() : base(typeof(ISEAssemblyChangeEvents))
        {
        }
    }

    public class AssemblyDocument : SolidEdgeDocument
    {
        private Occurrences _occurrences;

        internal AssemblyDocument(SolidEdgeFramework.Application application, string fullName) : base(application, fullName)
        {
        }

        public override DocumentTypeConstants Type => DocumentTypeConstants.igAssemblyDocument;
        public AssemblyRecomputeEvents AssemblyRecomputeEvents { get; } = new AssemblyRecomputeEvents();
        public AssemblyChangeEvents AssemblyChangeEvents { get; } = new AssemblyChangeEvents();

        /// <summary>The occurrences, one per linked file.</summary>
        public Occurrences Occurrences => _occurrences ?? (_occurrences = new Occurrences(this));

        /// <summary>
        /// A reference to Entity seen through the occurrence: Reference.Object is the entity, Reference.ImmediateParent
        /// the occurrence. An entity that is itself a reference is put one occurrence deeper.
        /// </summary>
        public Reference CreateReference(Occurrence Occurrence, object Entity)
        {
            if (Entity is Reference inner)
                return new Reference(inner.Object, CreateReference(Occurrence, inner.ImmediateParent));
            return new Reference(Entity, Occurrence);
        }
    }

    public class Occurrences : IEnumerable
    {
        private readonly AssemblyDocument _document;
        private readonly List<Occurrence> _items = new List<Occurrence>();

        internal Occurrences(AssemblyDocument document)
        {
            _document = document;
            foreach (string file in document.LinkedFiles)
                _items.Add(new Occurrence(this, file, NextName(file)));
        }

        /// <summary>The assembly document.</summary>
        public object Parent => _document;
        public int Count => _items.Count;

        /// <summary>1-based.</summary>
        public Occurrence Item(int Index) => _items[Index - 1];

        public IEnumerator GetEnumerator() => _items.GetEnumerator();

        /// <summary>Places a file (ISEAssemblyRecomputeEvents.AfterAdd).</summary>
        public Occurrence AddByFilename(string OccurrenceFileName)
        {
            // The file is not opened or checked for existence here, so a path to a missing file
            // still gives a new occurrence, raises AfterAdd and marks the document dirty; Solid
            // Edge has to open the file to place it and fails when it cannot.
            string fullName = Path.GetFullPath(OccurrenceFileName);
            var occurrence = new Occurrence(this, fullName, NextName(fullName));
            _items.Add(occurrence);
            _document.LinkedFiles.Add(fullName);
            _document.Dirty = true;
            _document.AssemblyRecomputeEvents.Raise<ISEAssemblyRecomputeEvents>(s => s.AfterAdd(_document, occurrence, ObjectType.igOccurrence));
            return occurrence;
        }

        internal AssemblyDocument Document => _document;

        internal void Delete(Occurrence occurrence)
        {
            _document.AssemblyRecomputeEvents.Raise<ISEAssemblyRecomputeEvents>(s => s.BeforeDelete(_document, occurrence, ObjectType.igOccurrence));
            int index = _items.IndexOf(occurrence);
            _items.RemoveAt(index);
            _document.LinkedFiles.RemoveAt(index);
            _document.Dirty = true;
        }

        internal void Replace(Occurrence occurrence, string fullName)
        {
            _document.AssemblyChangeEvents.Raise<ISEAssemblyChangeEvents>(s => s.BeforeChange(_document, occurrence, ObjectType.igOccurrence, seAssemblyChangeEventsConstants.seAssemblyOccurrenceReplace));
            _document.LinkedFiles[_items.IndexOf(occurrence)] = fullName;
            // The new file is not opened or checked here either: a missing file still replaces the
            // old one. The same Occurrence object stays in the collection under a newly numbered
            // name.
            occurrence.SetFile(fullName, NextName(fullName));
            _document.Dirty = true;
            _document.AssemblyChangeEvents.Raise<ISEAssemblyChangeEvents>(s => s.AfterChange(_document, occurrence, ObjectType.igOccurrence, seAssemblyChangeEventsConstants.seAssemblyOccurrenceReplace));
            _document.AssemblyRecomputeEvents.Raise<ISEAssemblyRecomputeEvents>(s => s.AfterModify(_document, occurrence, ObjectType.igOccurrence, seAssemblyEventConstants.seAssemblyOccurrenceReplaced));
        }

        private string NextName(string fullName)
        {
            string file = Path.GetFileName(fullName);
            int n = 1;
            while (_items.Any(o => o.Name == file + ":" + n)) n++;
            return file + ":" + n;
        }
    }

    /// <summary>One placed file of an assembly.</summary>
    public class Occurrence
    {
        internal Occurrence(Occurrences parent, string fullName, string name)
        {
            Parent = parent;
            SetFile(fullName, name);
        }

        /// <summary>"file.par:1".</summary>
        public string Name { get; private set; }
        public string OccurrenceFileName { get; private set; }
        public string PartFileName => OccurrenceFileName;
        /// <summary>The Occurrences collection that holds it.</summary>
        public object Parent { get; }
        public AssemblyDocument TopLevelDocument => ((Occurrences)Parent).Document;

        public void Delete() => ((Occurrences)Parent).Delete(this);

        /// <summary>Puts another file in its place (ISEAssemblyChangeEvents Before/AfterChange, ISEAssemblyRecomputeEvents.AfterModify).</summary>
        public void Replace(string NewOccurrenceFileName) => ((Occurrences)Parent).Replace(this, Path.GetFullPath(NewOccurrenceFileName));

        internal void SetFile(string fullName, string name)
        {
            OccurrenceFileName = fullName;
            Name = name;
        }
    }
}
