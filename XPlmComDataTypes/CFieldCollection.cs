/*
 * Keeps an ordered list of fields addressed by 1-based index or by name, ignoring case. Add and
 * Add2 append the given objects themselves, while Update, Update2 and clone work on copies made by
 * CField.clone. Enumeration runs over a snapshot of the list.
 */
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace XPlmComDataTypes
{
    public class CFieldCollection : IFieldCollection
    {
        private readonly List<IField> m_items = new List<IField>();
        private IFieldCollection m_attributes;

        public CFieldCollection() { }

        public int Id { get; } = Util.NextId();
        public int Count => m_items.Count;
        /// <summary>
        /// Indexes are 1-based. 0 or an index past Count gives null, so with three fields this[4]
        /// is null.
        /// </summary>
        public IField this[int index] => index >= 1 && index <= m_items.Count ? m_items[index - 1] : null;

        public IFieldCollection Attributes
        {
            get => m_attributes ??= new CFieldCollectionClass();
            set => m_attributes = value;
        }

        internal IFieldCollection AttributesOrNull => m_attributes;

        public IField Add(IField field)
        {
            m_items.Add(field);
            return field;
        }

        public IField AddField(string name, object value) => Add(new CFieldClass { Name = name, Value = value });

        public void Add2(IFieldCollection fields)
        {
            if (fields == null) return;
            // The same field objects are appended, so both collections then share them.
            foreach (IField f in fields.ToList()) m_items.Add(f);
        }

        public IField getItemByName(string name) => m_items.FirstOrDefault(f => f != null && Util.SameName(f.Name, name));

        /// <summary>
        /// Returns "" both for a missing field and for a field whose value is null.
        /// </summary>
        public string getItemByName2(string name) => getItemByName(name)?.StringValue ?? "";

        /// <summary>
        /// Removes every field with that name, not just the first.
        /// </summary>
        public void RemoveByName(string name) => m_items.RemoveAll(f => f != null && Util.SameName(f.Name, name));

        public void Update(IFieldCollection fields)
        {
            if (fields == null) return;
            foreach (IField f in fields.ToList()) Update2(f);
        }

        public void Update2(IField field)
        {
            if (field == null) return;
            // An existing field keeps its own object and attributes and takes only the incoming
            // value. A new name is added as a copy, so the source stays independent.
            IField own = getItemByName(field.Name);
            if (own == null)
                m_items.Add(CopyOf(field));
            else
                own.Value = field.Value;
        }

        public IFieldCollection clone()
        {
            var copy = new CFieldCollectionClass { Attributes = Util.CloneAttributes(m_attributes) };
            foreach (IField f in m_items) copy.m_items.Add(CopyOf(f));
            return copy;
        }

        private static IField CopyOf(IField f) => ((CField)f)?.clone();

        public string toXMLString() => XPlmXml.Write(w => XPlmXml.WriteFieldCollection(w, this));
        public string toString() => XPlmDump.Dump(this);

        // Enumerates a snapshot, so callers may change the collection inside a loop.
        public IEnumerator<IField> GetEnumerator() => ((IEnumerable<IField>)m_items.ToArray()).GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class CFieldCollectionClass : CFieldCollection { }
}
