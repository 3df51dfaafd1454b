/*
 * Turns the data types into indented plain text for toString. Each public Dump overload starts a
 * StringBuilder and hands it to the private writers, which call one another downward: a parameter
 * list writes its field collection, its structures and its tables, a structure writes its fields,
 * and each field becomes one line. Every writer passes its nesting level to Line, and Attrs adds
 * an object's attributes to the end of its header line.
 */
using System.Linq;
using System.Text;

namespace XPlmComDataTypes
{
    /// <summary>The readable text that toString gives: one line per object, two spaces per level.</summary>
    internal static class XPlmDump
    {
        internal static string Dump(IField f) { var sb = new StringBuilder(); Field(sb, f, 0); return sb.ToString(); }
        internal static string Dump(IFieldCollection fc) { var sb = new StringBuilder(); Fields(sb, "FieldCollection", fc, 0); return sb.ToString(); }
        internal static string Dump(IStructureCollection sc) { var sb = new StringBuilder(); Structures(sb, sc, 0); return sb.ToString(); }

        internal static string Dump(IParameterList p)
        {
            var sb = new StringBuilder();
            Line(sb, 0, "ParameterList" + Attrs(p.Attributes));
            Fields(sb, "FieldCollection", p.FieldCollection, 1);
            Structures(sb, p.StructureCollection, 1);
            Line(sb, 1, "TableCollection" + Attrs(p.TableCollection?.Attributes));
            if (p.TableCollection != null)
                foreach (ITable t in p.TableCollection)
                {
                    if (t == null) continue;
                    Line(sb, 2, "Table " + t.Name + Attrs(t.Attributes));
                    // Rows are numbered from 1 in the order the table enumerates them, so the
                    // first row prints as "Row 1" at level 3, six spaces in.
                    int row = 0;
                    if (t.FieldCollectionTable != null)
                        foreach (IFieldCollection r in t.FieldCollectionTable) Fields(sb, "Row " + ++row, r, 3);
                }
            return sb.ToString();
        }

        private static void Structures(StringBuilder sb, IStructureCollection sc, int level)
        {
            // A null collection still gets its header line, with no attributes, and nothing below
            // it.
            Line(sb, level, "StructureCollection" + Attrs(sc?.Attributes));
            if (sc == null) return;
            foreach (IStructure s in sc)
                if (s != null) Fields(sb, "Structure " + s.Name + Attrs(s.Attributes), s.FieldCollection, level + 1);
        }

        private static void Fields(StringBuilder sb, string title, IFieldCollection fc, int level)
        {
            Line(sb, level, title + Attrs(fc?.Attributes));
            if (fc != null) foreach (IField f in fc) Field(sb, f, level + 1);
        }

        private static void Field(StringBuilder sb, IField f, int level)
        {
            if (f != null) Line(sb, level, f.Name + " = " + f.StringValue + Attrs(f.Attributes));
        }

        /// <summary>
        /// Null or empty attributes add nothing; otherwise null entries are dropped and the rest
        /// are joined, so fields DBType=integer and Key=1 give " [DBType=integer, Key=1]".
        /// </summary>
        private static string Attrs(IFieldCollection a) =>
            a == null || a.Count == 0 ? "" : " [" + string.Join(", ", a.Where(f => f != null).Select(f => f.Name + "=" + f.StringValue)) + "]";

        private static void Line(StringBuilder sb, int level, string text) => sb.Append(' ', 2 * level).AppendLine(text);
    }
}
