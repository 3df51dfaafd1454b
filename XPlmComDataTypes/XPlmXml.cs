/*
 * Converts the data types to and from XML. On the write side, Write runs a callback on an
 * indenting fragment writer and returns the text. Each Write method opens its element with Start,
 * which also turns the object's Attributes into XML attributes, then calls the writer for the next
 * type down and closes its own element. On the read side, Find parses the text, and matching Read
 * methods walk the element tree downward and build new C...Class objects. They use Children and
 * Child to look only at direct child elements by local name.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Xml;

namespace XPlmComDataTypes
{
    /// <summary>
    /// The XML form of the data types, as toXMLString writes it and as the transaction files hold it
    /// inside &lt;Import&gt;. Names, values and table/structure names are child elements; the Attributes of
    /// each object are XML attributes of its element:
    /// Parameter(FieldCollection, StructureCollection, TableCollection),
    /// Field(Name, Value), Structure(Name, FieldCollection), Table(Name, FieldCollectionTable(FieldCollection*)),
    /// XPlmDocument(Parameter, XPlmDocumentCollection(XPlmDocument*)).
    /// The read methods take that same form back.
    /// </summary>
    public static class XPlmXml
    {
        // ---------------------------------------------------------------- write

        internal static string Write(Action<XmlWriter> write)
        {
            var sb = new StringBuilder();
            // Fragment conformance lets the callback write any sequence of elements with no single
            // root, and no XML declaration is put in front.
            var settings = new XmlWriterSettings { OmitXmlDeclaration = true, Indent = true, ConformanceLevel = ConformanceLevel.Fragment };
            // Disposing the writer flushes it, so the builder is read only after the using block
            // ends.
            using (XmlWriter w = XmlWriter.Create(sb, settings)) write(w);
            return sb.ToString();
        }

        private static IFieldCollection AttributesOf(object o)
        {
            // A switch takes the first case that matches, so the concrete classes, which also
            // implement the interfaces, must stay ahead of the interface cases to be read through
            // AttributesOrNull. A null object matches no type pattern and falls to the default.
            switch (o)
            {
                case CField x: return x.AttributesOrNull;
                case CFieldCollection x: return x.AttributesOrNull;
                case CFieldCollectionTable x: return x.AttributesOrNull;
                case CStructure x: return x.AttributesOrNull;
                case CStructureCollection x: return x.AttributesOrNull;
                case CTable x: return x.AttributesOrNull;
                case CTableCollection x: return x.AttributesOrNull;
                case CParameterList x: return x.AttributesOrNull;
                case CXPlmDocument x: return x.AttributesOrNull;
                case CXPlmDocumentCollection x: return x.AttributesOrNull;
                case IField x: return x.Attributes;
                case IFieldCollection x: return x.Attributes;
                case IFieldCollectionTable x: return x.Attributes;
                case IStructure x: return x.Attributes;
                case IStructureCollection x: return x.Attributes;
                case ITable x: return x.Attributes;
                case ITableCollection x: return x.Attributes;
                case IParameterList x: return x.Attributes;
                case IXPlmDocument x: return x.Attributes;
                case IXPlmDocumentCollection x: return x.Attributes;
                default: return null;
            }
        }

        /// <summary>Starts the element and writes the object's attributes (names XML-encoded, first of a name wins).</summary>
        private static void Start(XmlWriter w, string element, object o)
        {
            // The element is left open; the calling writer adds the content and must close it with
            // WriteEndElement.
            w.WriteStartElement(element);
            IFieldCollection attributes = AttributesOf(o);
            if (attributes == null) return;
            // XML allows each attribute name only once per element, which is why names already
            // written are tracked here.
            var written = new HashSet<string>();
            foreach (IField a in attributes)
            {
                if (a == null || string.IsNullOrEmpty(a.Name)) continue;
                // Encoding makes any text a legal XML name, for example "Is Auto" becomes
                // "Is_x0020_Auto"; ReadAttributes decodes it back.
                string name = XmlConvert.EncodeLocalName(a.Name);
                if (written.Add(name)) w.WriteAttributeString(name, a.StringValue);
            }
        }

        internal static void WriteField(XmlWriter w, IField f)
        {
            // A null field writes no element at all, unlike a null collection, which still writes
            // an empty one.
            if (f == null) return;
            Start(w, "Field", f);
            w.WriteElementString("Name", f.Name ?? "");
            // The value is written only as its text form, so its type is not kept; reading it back
            // gives a string.
            w.WriteElementString("Value", f.StringValue);
            w.WriteEndElement();
        }

        internal static void WriteFieldCollection(XmlWriter w, IFieldCollection fc)
        {
            Start(w, "FieldCollection", fc);
            if (fc != null) foreach (IField f in fc) WriteField(w, f);
            w.WriteEndElement();
        }

        internal static void WriteFieldCollectionTable(XmlWriter w, IFieldCollectionTable t)
        {
            Start(w, "FieldCollectionTable", t);
            if (t != null) foreach (IFieldCollection row in t) WriteFieldCollection(w, row);
            w.WriteEndElement();
        }

        internal static void WriteStructure(XmlWriter w, IStructure s)
        {
            if (s == null) return;
            Start(w, "Structure", s);
            w.WriteElementString("Name", s.Name ?? "");
            WriteFieldCollection(w, s.FieldCollection);
            w.WriteEndElement();
        }

        internal static void WriteTable(XmlWriter w, ITable t)
        {
            if (t == null) return;
            Start(w, "Table", t);
            w.WriteElementString("Name", t.Name ?? "");
            WriteFieldCollectionTable(w, t.FieldCollectionTable);
            w.WriteEndElement();
        }

        internal static void WriteParameterList(XmlWriter w, IParameterList p)
        {
            // A null list still writes a Parameter element holding three empty collection
            // elements, which the reader turns back into an empty list.
            Start(w, "Parameter", p);
            WriteFieldCollection(w, p?.FieldCollection);
            Start(w, "StructureCollection", p?.StructureCollection);
            if (p?.StructureCollection != null) foreach (IStructure s in p.StructureCollection) WriteStructure(w, s);
            w.WriteEndElement();
            Start(w, "TableCollection", p?.TableCollection);
            if (p?.TableCollection != null) foreach (ITable t in p.TableCollection) WriteTable(w, t);
            w.WriteEndElement();
            // The three end calls close StructureCollection, TableCollection and Parameter, in
            // that order.
            w.WriteEndElement();
        }

        /// <summary>depth 0 leaves the children out; a negative depth writes every level.</summary>
        internal static void WriteDocument(XmlWriter w, IXPlmDocument d, int depth)
        {
            if (d == null) return;
            Start(w, "XPlmDocument", d);
            WriteParameterList(w, d.ParameterList);
            // Each level down passes depth minus one. Depth 1 writes the document and its direct
            // children, whose own children are left out at 0. Depth -1 goes -2, -3 and so on and
            // never reaches 0. At depth 0 no XPlmDocumentCollection element is written at all.
            if (depth != 0 && d.Children != null) WriteDocumentCollection(w, d.Children, depth - 1);
            w.WriteEndElement();
        }

        internal static void WriteDocumentCollection(XmlWriter w, IXPlmDocumentCollection c, int depth)
        {
            Start(w, "XPlmDocumentCollection", c);
            if (c != null) foreach (IXPlmDocument d in c) WriteDocument(w, d, depth);
            w.WriteEndElement();
        }

        // ---------------------------------------------------------------- read

        /// <summary>The parameter list of the first Parameter element in the XML (the root or below it).</summary>
        public static IParameterList ParameterListFromXMLString(string xml)
        {
            XmlElement e = Find(xml, "Parameter");
            return e == null ? null : ReadParameterList(e);
        }

        /// <summary>The document of the first XPlmDocument element in the XML (the root or below it).</summary>
        public static IXPlmDocument DocumentFromXMLString(string xml)
        {
            XmlElement e = Find(xml, "XPlmDocument");
            return e == null ? null : ReadDocument(e);
        }

        private static XmlElement Find(string xml, string name)
        {
            // Null, empty or blank text gives null without parsing; other text that is not
            // well-formed XML makes LoadXml throw.
            if (string.IsNullOrWhiteSpace(xml)) return null;
            // Whitespace is kept so that a value of blanks reads back as written.
            var doc = new XmlDocument { PreserveWhitespace = true };
            doc.LoadXml(xml);
            XmlElement root = doc.DocumentElement;
            if (root == null) return null;
            // The root is checked first, then the first element of that name anywhere below it in
            // document order; when there is none, the indexer gives null and so does the method.
            return root.LocalName == name ? root : root.GetElementsByTagName(name)[0] as XmlElement;
        }

        private static IEnumerable<XmlElement> Children(XmlElement e, string name)
        {
            // Only direct children are looked at, so an element nested deeper inside another is
            // not picked up; matching on the local name ignores any prefix.
            foreach (XmlNode n in e.ChildNodes)
                if (n is XmlElement c && c.LocalName == name) yield return c;
        }

        private static XmlElement Child(XmlElement e, string name)
        {
            foreach (XmlElement c in Children(e, name)) return c;
            return null;
        }

        private static void ReadAttributes(XmlElement e, Func<IFieldCollection> attributes)
        {
            // Because a delegate is passed in, an element without XML attributes never asks the
            // object for its Attributes collection.
            foreach (XmlAttribute a in e.Attributes)
            {
                // Namespace declarations and xml-prefixed attributes such as xml:space belong to
                // the XML itself, not to the object, so they are not read as attributes.
                if (a.Name == "xmlns" || a.Prefix == "xmlns" || a.Prefix == "xml") continue;
                attributes().AddField(XmlConvert.DecodeName(a.LocalName), a.Value);
            }
        }

        /// <summary>
        /// A missing Name or Value element reads as an empty string; InnerText joins all text under
        /// the element.
        /// </summary>
        private static string Text(XmlElement e, string name) => Child(e, name)?.InnerText ?? "";

        private static IField ReadField(XmlElement e)
        {
            // Value is always stored as a string, since the XML carries only the text form.
            var f = new CFieldClass { Name = Text(e, "Name"), Value = Text(e, "Value") };
            ReadAttributes(e, () => f.Attributes);
            return f;
        }

        internal static IFieldCollection ReadFieldCollection(XmlElement e)
        {
            var fc = new CFieldCollectionClass();
            // A missing element gives an empty collection, never null, so callers can pass Child's
            // result straight in.
            if (e == null) return fc;
            ReadAttributes(e, () => fc.Attributes);
            foreach (XmlElement f in Children(e, "Field")) fc.Add(ReadField(f));
            return fc;
        }

        private static IFieldCollectionTable ReadFieldCollectionTable(XmlElement e)
        {
            var t = new CFieldCollectionTableClass();
            if (e == null) return t;
            ReadAttributes(e, () => t.Attributes);
            foreach (XmlElement row in Children(e, "FieldCollection")) t.Add(ReadFieldCollection(row));
            return t;
        }

        private static IStructure ReadStructure(XmlElement e)
        {
            // When the structure has no FieldCollection element, Child gives null and the
            // structure still gets an empty field collection.
            var s = new CStructureClass { Name = Text(e, "Name"), FieldCollection = ReadFieldCollection(Child(e, "FieldCollection")) };
            ReadAttributes(e, () => s.Attributes);
            return s;
        }

        private static ITable ReadTable(XmlElement e)
        {
            var t = new CTableClass { Name = Text(e, "Name"), FieldCollectionTable = ReadFieldCollectionTable(Child(e, "FieldCollectionTable")) };
            ReadAttributes(e, () => t.Attributes);
            return t;
        }

        public static IParameterList ReadParameterList(XmlElement e)
        {
            var p = new CParameterListClass();
            if (e == null) return p;
            ReadAttributes(e, () => p.Attributes);
            // FieldCollection is replaced with a freshly read one, while structures and tables are
            // added to the collections the new list already holds.
            p.FieldCollection = ReadFieldCollection(Child(e, "FieldCollection"));
            XmlElement sc = Child(e, "StructureCollection");
            if (sc != null)
            {
                // Attributes of the StructureCollection and TableCollection elements go onto the
                // list's collections, mirroring how WriteParameterList writes them.
                ReadAttributes(sc, () => p.StructureCollection.Attributes);
                foreach (XmlElement s in Children(sc, "Structure")) p.StructureCollection.Add(ReadStructure(s));
            }
            XmlElement tc = Child(e, "TableCollection");
            if (tc != null)
            {
                ReadAttributes(tc, () => p.TableCollection.Attributes);
                foreach (XmlElement t in Children(tc, "Table")) p.TableCollection.Add(ReadTable(t));
            }
            return p;
        }

        private static IXPlmDocument ReadDocument(XmlElement e)
        {
            var d = new CXPlmDocumentClass();
            ReadAttributes(e, () => d.Attributes);
            // A document without a Parameter element still gets an empty parameter list, since
            // ReadParameterList returns one for null.
            d.ParameterList = ReadParameterList(Child(e, "Parameter"));
            XmlElement c = Child(e, "XPlmDocumentCollection");
            // Children is assigned only when the element has an XPlmDocumentCollection; without
            // one the document keeps the Children it was created with.
            if (c != null) d.Children = ReadDocumentCollection(c);
            return d;
        }

        private static IXPlmDocumentCollection ReadDocumentCollection(XmlElement e)
        {
            var c = new CXPlmDocumentCollectionClass();
            if (e == null) return c;
            ReadAttributes(e, () => c.Attributes);
            // ReadDocument and ReadDocumentCollection call each other, so the nesting depth in the
            // XML sets the recursion depth.
            foreach (XmlElement d in Children(e, "XPlmDocument")) c.Add(ReadDocument(d));
            return c;
        }
    }
}
