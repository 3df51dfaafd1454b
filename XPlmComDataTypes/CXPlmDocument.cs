/*
 * Builds a tree of documents, each with a parameter list, attributes and a collection of children,
 * plus a Father link from child to parent. That link is set only on documents without a father. It
 * is set when a collection becomes some document's Children, or when a document is added to a
 * collection through its Owner. Flat lists the tree without touching fathers, and clone copies a
 * whole subtree so each copied child gets the copied parent.
 */
using System.Collections;
using System.Collections.Generic;

namespace XPlmComDataTypes
{
    public class CXPlmDocument : IXPlmDocument
    {
        private IFieldCollection m_attributes;
        private IXPlmDocumentCollection m_children;

        public CXPlmDocument()
        {
            // Using the setter makes this document the Owner of the new collection, so documents
            // added later get it as father.
            Children = new CXPlmDocumentCollectionClass();
        }

        public int Id { get; } = Util.NextId();
        public IParameterList ParameterList { get; set; } = new CParameterListClass();

        /// <summary>Setting a collection makes this document the father of its documents and of those added later,
        /// where they have no father yet (a flattened list keeps the fathers of the tree).</summary>
        public IXPlmDocumentCollection Children
        {
            get => m_children;
            set
            {
                m_children = value;
                // Other collection types get fathers for their present documents only.
                if (value is CXPlmDocumentCollection c) c.Owner = this;
                if (value != null)
                    foreach (IXPlmDocument d in value)
                        if (d is CXPlmDocument cd && cd.Father == null) cd.Father = this;
            }
        }

        public IFieldCollection Attributes
        {
            get => m_attributes ??= new CFieldCollectionClass();
            set => m_attributes = value;
        }

        internal IFieldCollection AttributesOrNull => m_attributes;

        public IXPlmDocument Father { get; internal set; }

        public IXPlmDocumentCollection Flat
        {
            get
            {
                var flat = new CXPlmDocumentCollectionClass();
                // The visited set stops a repeated document or a cycle from being listed twice or
                // recursing forever.
                AddFlat(this, flat, new HashSet<IXPlmDocument>());
                return flat;
            }
        }

        private static void AddFlat(IXPlmDocument doc, CXPlmDocumentCollection flat, HashSet<IXPlmDocument> seen)
        {
            if (doc == null || !seen.Add(doc)) return;
            // The walk is pre-order, so the document Flat was read from comes first. AddPlain
            // leaves fathers as they were.
            flat.AddPlain(doc);
            if (doc.Children != null)
                foreach (IXPlmDocument child in doc.Children) AddFlat(child, flat, seen);
        }

        /// <summary>A copy of the parameter list, attributes and all children; the copy has no father.</summary>
        public IXPlmDocument clone()
        {
            var copy = new CXPlmDocumentClass
            {
                ParameterList = ParameterList?.clone(),
                Attributes = Util.CloneAttributes(m_attributes),
            };
            // The constructor gave the copy an empty children collection; it becomes null only
            // when the source has none.
            if (m_children == null) copy.Children = null;
            else
            {
                // Reading Attributes here creates an empty collection on the source children if
                // they had none.
                copy.Children.Attributes = Util.CloneAttributes(m_children.Attributes);
                // Child copies have no father, so Add on the owned collection makes the copy their
                // father.
                foreach (IXPlmDocument child in m_children) copy.Children.Add(child?.clone());
            }
            return copy;
        }

        public string toXMLString(int depth = -1) => XPlmXml.Write(w => XPlmXml.WriteDocument(w, this, depth));
    }

    public class CXPlmDocumentClass : CXPlmDocument { }

    public class CXPlmDocumentCollection : IXPlmDocumentCollection
    {
        private readonly List<IXPlmDocument> m_items = new List<IXPlmDocument>();
        private IFieldCollection m_attributes;

        public CXPlmDocumentCollection() { }

        /// <summary>The document whose Children this is; it becomes the father of added documents that have none.</summary>
        internal CXPlmDocument Owner { get; set; }

        public int Id { get; } = Util.NextId();
        public int Count => m_items.Count;
        public IXPlmDocument this[int index] => index >= 1 && index <= m_items.Count ? m_items[index - 1] : null;

        public IFieldCollection Attributes
        {
            get => m_attributes ??= new CFieldCollectionClass();
            set => m_attributes = value;
        }

        internal IFieldCollection AttributesOrNull => m_attributes;

        public IXPlmDocument Add(IXPlmDocument document)
        {
            m_items.Add(document);
            if (Owner != null && document is CXPlmDocument d && d.Father == null) d.Father = Owner;
            return document;
        }

        internal void AddPlain(IXPlmDocument document) => m_items.Add(document);

        public IXPlmDocument Remove(int index)
        {
            IXPlmDocument doc = this[index];
            // Returns the removed document, or null for a bad index. The removed document's Father
            // still points at the old owner.
            if (index >= 1 && index <= m_items.Count) m_items.RemoveAt(index - 1);
            return doc;
        }

        public string toXMLString(int depth = -1) => XPlmXml.Write(w => XPlmXml.WriteDocumentCollection(w, this, depth));

        public IEnumerator<IXPlmDocument> GetEnumerator() => ((IEnumerable<IXPlmDocument>)m_items.ToArray()).GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class CXPlmDocumentCollectionClass : CXPlmDocumentCollection { }

    /// <summary>The document collection that 013 MSave.vb creates; only its constructor is called.</summary>
    public class CXPlmMultiMapDocumentCollection : CXPlmDocumentCollection { }
}
