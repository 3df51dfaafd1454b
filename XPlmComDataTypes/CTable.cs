/*
 * Defines a named table whose rows form a field collection table, and an ordered collection of
 * tables found by name, ignoring case. The clone methods here are internal, so tables are copied
 * only inside this library, as CParameterList.clone does through CTableCollection.clone.
 */
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace XPlmComDataTypes
{
    public class CTable : ITable
    {
        private IFieldCollection m_attributes;

        public CTable() { }

        public int Id { get; } = Util.NextId();
        public string Name { get; set; }
        public IFieldCollectionTable FieldCollectionTable { get; set; } = new CFieldCollectionTableClass();

        public IFieldCollection Attributes
        {
            get => m_attributes ??= new CFieldCollectionClass();
            set => m_attributes = value;
        }

        internal IFieldCollection AttributesOrNull => m_attributes;

        /// <summary>
        /// A table whose row list was set to null gets a new empty one before the row is appended.
        /// </summary>
        public IFieldCollection Add(IFieldCollection row) => (FieldCollectionTable ??= new CFieldCollectionTableClass()).Add(row);

        /// <summary>
        /// Copies the name, all rows (through the row table's clone) and the attributes into a new
        /// CTableClass.
        /// </summary>
        internal ITable clone() => new CTableClass
        {
            Name = Name,
            FieldCollectionTable = FieldCollectionTable?.clone(),
            Attributes = Util.CloneAttributes(m_attributes),
        };
    }

    public class CTableClass : CTable { }

    public class CTableCollection : ITableCollection
    {
        private readonly List<ITable> m_items = new List<ITable>();
        private IFieldCollection m_attributes;

        public CTableCollection() { }

        public int Id { get; } = Util.NextId();
        public int Count => m_items.Count;
        /// <summary>
        /// Indexes are 1-based, so 0 or an index past Count returns null.
        /// </summary>
        public ITable this[int index] => index >= 1 && index <= m_items.Count ? m_items[index - 1] : null;

        public IFieldCollection Attributes
        {
            get => m_attributes ??= new CFieldCollectionClass();
            set => m_attributes = value;
        }

        internal IFieldCollection AttributesOrNull => m_attributes;

        public ITable Add(ITable table)
        {
            m_items.Add(table);
            return table;
        }

        public void Add2(ITableCollection tables)
        {
            if (tables == null) return;
            // Appends the other collection's table objects themselves, so the tables are then
            // shared.
            foreach (ITable t in tables.ToList()) m_items.Add(t);
        }

        /// <summary>
        /// When names repeat, the first table with a matching name wins.
        /// </summary>
        public ITable getItemByName(string name) => m_items.FirstOrDefault(t => t != null && Util.SameName(t.Name, name));

        internal ITableCollection clone()
        {
            var copy = new CTableCollectionClass { Attributes = Util.CloneAttributes(m_attributes) };
            // Each table is cast to CTable to reach its internal clone, and null entries stay
            // null.
            foreach (ITable t in m_items) copy.m_items.Add(((CTable)t)?.clone());
            return copy;
        }

        public IEnumerator<ITable> GetEnumerator() => ((IEnumerable<ITable>)m_items.ToArray()).GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class CTableCollectionClass : CTableCollection { }
}
