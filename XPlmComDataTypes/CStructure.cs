/*
 * Defines a named structure holding a field collection, and a collection of structures looked up
 * by name, ignoring case. Structure methods recreate the field collection if it was set to null
 * before delegating to it, so Add and Update never fail on a missing collection. Add and Add2
 * store objects as given, while clone copies down to the fields.
 */
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace XPlmComDataTypes
{
    public class CStructure : IStructure
    {
        private IFieldCollection m_attributes;

        public CStructure() { }

        public int Id { get; } = Util.NextId();
        public string Name { get; set; }
        public IFieldCollection FieldCollection { get; set; } = new CFieldCollectionClass();

        public IFieldCollection Attributes
        {
            get => m_attributes ??= new CFieldCollectionClass();
            set => m_attributes = value;
        }

        internal IFieldCollection AttributesOrNull => m_attributes;

        /// <summary>
        /// If FieldCollection was set to null, a new empty one is created and kept before the field
        /// is added.
        /// </summary>
        public IField Add(IField field) => (FieldCollection ??= new CFieldCollectionClass()).Add(field);

        public void Add2(IFieldCollection fields) => (FieldCollection ??= new CFieldCollectionClass()).Add2(fields);

        /// <summary>
        /// Returns null both when the field is missing and when FieldCollection is null; nothing is
        /// created here.
        /// </summary>
        public IField getFieldByName(string name) => FieldCollection?.getItemByName(name);

        public void Update(IStructure structure)
        {
            // Merges by name through CFieldCollection.Update. Fields present here take the other
            // structure's values, new ones are added as copies, and fields found only here remain.
            if (structure?.FieldCollection == null) return;
            (FieldCollection ??= new CFieldCollectionClass()).Update(structure.FieldCollection);
        }

        public IStructure clone() => new CStructureClass
        {
            Name = Name,
            FieldCollection = FieldCollection?.clone(),
            Attributes = Util.CloneAttributes(m_attributes),
        };
    }

    public class CStructureClass : CStructure { }

    public class CStructureCollection : IStructureCollection
    {
        private readonly List<IStructure> m_items = new List<IStructure>();
        private IFieldCollection m_attributes;

        public CStructureCollection() { }

        public int Id { get; } = Util.NextId();
        public int Count => m_items.Count;
        public IStructure this[int index] => index >= 1 && index <= m_items.Count ? m_items[index - 1] : null;

        public IFieldCollection Attributes
        {
            get => m_attributes ??= new CFieldCollectionClass();
            set => m_attributes = value;
        }

        internal IFieldCollection AttributesOrNull => m_attributes;

        public IStructure Add(IStructure structure)
        {
            m_items.Add(structure);
            return structure;
        }

        public void Add2(IStructureCollection structures)
        {
            if (structures == null) return;
            // Appends the same structure objects, not copies, so both collections then share them.
            foreach (IStructure s in structures.ToList()) m_items.Add(s);
        }

        public IStructure getItemByName(string name) => m_items.FirstOrDefault(s => s != null && Util.SameName(s.Name, name));

        /// <summary>
        /// The field name comes first and the structure name second.
        /// </summary>
        public IField getFieldByName(string fieldName, string structureName) => getItemByName(structureName)?.getFieldByName(fieldName);

        /// <summary>
        /// Removes every structure with that name.
        /// </summary>
        public void RemoveByName(string name) => m_items.RemoveAll(s => s != null && Util.SameName(s.Name, name));

        public IStructureCollection clone()
        {
            var copy = new CStructureCollectionClass { Attributes = Util.CloneAttributes(m_attributes) };
            // Each structure is deep-copied through its clone, and null entries stay null.
            foreach (IStructure s in m_items) copy.m_items.Add(s?.clone());
            return copy;
        }

        public string toString() => XPlmDump.Dump(this);

        public IEnumerator<IStructure> GetEnumerator() => ((IEnumerable<IStructure>)m_items.ToArray()).GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class CStructureCollectionClass : CStructureCollection { }
}
