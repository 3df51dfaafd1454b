/*
 * Builds in-memory documents for the converter tests. F makes a field and its attributes, and S
 * puts fields into a named structure. Doc adds the structures to one document's parameter list in
 * the order they are given, so the first structure passed comes first. Both F and S read attribute
 * strings of the form name=value.
 */
using XPlmComDataTypes;

namespace AltaNia.Tests
{
    /// <summary>Builds the documents that the tests convert.</summary>
    internal static class Build
    {
        /// <summary>A field; attrs are name=value pairs.</summary>
        public static IField F(string name, object value, params string[] attrs)
        {
            IField f = new CFieldClass { Name = name, Value = value };
            foreach (var a in attrs)
            {
                // The split is at the first '=', so "a=b=c" gives name "a" and value "b=c"; each
                // attr string needs an '=' for the two Substring calls to succeed.
                int i = a.IndexOf('=');
                f.Attributes.AddField(a.Substring(0, i), a.Substring(i + 1));
            }
            return f;
        }

        public static IStructure S(string name, string[] attrs, params IField[] fields)
        {
            IStructure s = new CStructureClass { Name = name };
            foreach (var a in attrs)
            {
                int i = a.IndexOf('=');
                s.Attributes.AddField(a.Substring(0, i), a.Substring(i + 1));
            }
            foreach (var f in fields)
                s.FieldCollection.Add(f);
            return s;
        }

        public static IXPlmDocument Doc(params IStructure[] structures)
        {
            IXPlmDocument d = new CXPlmDocumentClass { ParameterList = new CParameterListClass() };
            foreach (var s in structures)
                d.ParameterList.StructureCollection.Add(s);
            return d;
        }
    }
}
