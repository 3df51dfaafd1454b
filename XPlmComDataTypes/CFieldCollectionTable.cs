/*
 * Keeps a 1-based list of rows, each row a field collection, and finds the first row whose named
 * field has a given value. Add and Update store rows as given; only clone copies them.
 */
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace XPlmComDataTypes
{
    public class CFieldCollectionTable : IFieldCollectionTable
    {
        private readonly List<IFieldCollection> m_items = new List<IFieldCollection>();
        private IFieldCollection m_attributes;

        public CFieldCollectionTable() { }

        public int Id { get; } = Util.NextId();
        public int Count => m_items.Count;
        /// <summary>
        /// Out-of-range indexes give null here, and Remove ignores them.
        /// </summary>
        public IFieldCollection this[int index] => index >= 1 && index <= m_items.Count ? m_items[index - 1] : null;

        public IFieldCollection Attributes
        {
            get => m_attributes ??= new CFieldCollectionClass();
            set => m_attributes = value;
        }

        internal IFieldCollection AttributesOrNull => m_attributes;

        public IFieldCollection Add(IFieldCollection row)
        {
            m_items.Add(row);
            return row;
        }

        public void Remove(int index)
        {
            if (index >= 1 && index <= m_items.Count) m_items.RemoveAt(index - 1);
        }

        public void Update(IFieldCollectionTable table)
        {
            if (table == null) return;
            // Appends the other table's row objects after the existing rows; it does not merge
            // rows by key.
            foreach (IFieldCollection row in table.ToList()) m_items.Add(row);
        }

        public IFieldCollection getItemFromField(string fieldName, object value)
        {
            string text = Util.AsString(value);
            // Both sides are compared as invariant strings. The number 5 matches a field holding
            // "5", and a null value matches a field that is empty or null. Rows lacking the field
            // never match.
            return m_items.FirstOrDefault(r => r != null && r.getItemByName(fieldName) is IField f && f.StringValue == text);
        }

        public IFieldCollectionTable clone()
        {
            var copy = new CFieldCollectionTableClass { Attributes = Util.CloneAttributes(m_attributes) };
            // Each row is copied with its own clone, and null rows stay null.
            foreach (IFieldCollection row in m_items) copy.m_items.Add(row?.clone());
            return copy;
        }

        public string toXMLString() => XPlmXml.Write(w => XPlmXml.WriteFieldCollectionTable(w, this));

        public IEnumerator<IFieldCollection> GetEnumerator() => ((IEnumerable<IFieldCollection>)m_items.ToArray()).GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class CFieldCollectionTableClass : CFieldCollectionTable { }
}
