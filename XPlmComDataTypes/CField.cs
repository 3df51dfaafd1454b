/*
 * Holds shared helpers for the data types and the basic field: a name with an arbitrary value plus
 * optional attributes. Every object draws its Id from one process-wide counter, and clone copies
 * the attributes but not the value.
 */
using System;
using System.Globalization;
using System.Threading;

namespace XPlmComDataTypes
{
    internal static class Util
    {
        private static int s_lastId;

        /// <summary>
        /// All types share this counter, so Ids are unique across types and threads, starting at 1.
        /// </summary>
        internal static int NextId() => Interlocked.Increment(ref s_lastId);

        internal static bool SameName(string a, string b) => string.Equals(a, b, StringComparison.OrdinalIgnoreCase);

        /// <summary>
        /// Null becomes an empty string, and numbers use the invariant culture, so 1.5 is always
        /// "1.5" whatever the locale.
        /// </summary>
        internal static string AsString(object value) =>
            value == null ? "" : Convert.ToString(value, CultureInfo.InvariantCulture) ?? "";

        internal static IFieldCollection CloneAttributes(IFieldCollection attributes) =>
            attributes == null ? null : attributes.clone();
    }

    public class CField : IField
    {
        private IFieldCollection m_attributes;

        public CField() { }

        public int Id { get; } = Util.NextId();
        public string Name { get; set; }
        public object Value { get; set; }
        public string StringValue => Util.AsString(Value);

        public IFieldCollection Attributes
        {
            get => m_attributes ??= new CFieldCollectionClass();
            set => m_attributes = value;
        }

        /// <summary>
        /// Reads the field without creating the empty collection that Attributes would create.
        /// </summary>
        internal IFieldCollection AttributesOrNull => m_attributes;

        /// <summary>A copy with copied attributes; the value object itself is shared.</summary>
        public IField clone() =>
            new CFieldClass { Name = Name, Value = Value, Attributes = Util.CloneAttributes(m_attributes) };

        public string toXMLString() => XPlmXml.Write(w => XPlmXml.WriteField(w, this));
        public string toString() => XPlmDump.Dump(this);
    }

    public class CFieldClass : CField { }
}
