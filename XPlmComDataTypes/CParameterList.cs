/*
 * Bundles the three parts of a parameter set: loose fields, named structures and named tables. Its
 * lookups walk into these parts and return null when any step is missing. clone copies all three
 * parts and the attributes.
 */
namespace XPlmComDataTypes
{
    public class CParameterList : IParameterList
    {
        private IFieldCollection m_attributes;

        public CParameterList() { }

        public int Id { get; } = Util.NextId();
        public IFieldCollection FieldCollection { get; set; } = new CFieldCollectionClass();
        public IStructureCollection StructureCollection { get; set; } = new CStructureCollectionClass();
        public ITableCollection TableCollection { get; set; } = new CTableCollectionClass();

        public IFieldCollection Attributes
        {
            get => m_attributes ??= new CFieldCollectionClass();
            set => m_attributes = value;
        }

        internal IFieldCollection AttributesOrNull => m_attributes;

        public IStructure getStructure(string name) => StructureCollection?.getItemByName(name);

        public ITable getTable(string name) => TableCollection?.getItemByName(name);

        public IField getFieldFromFieldCollection(string fieldName) => FieldCollection?.getItemByName(fieldName);

        public IField getFieldFromStructureCollection(string fieldName, string structureName) =>
            getStructure(structureName)?.getFieldByName(fieldName);

        /// <summary>
        /// The row is 1-based, so row 1 is the table's first row. A missing table, row or field
        /// gives null.
        /// </summary>
        public IField getFieldFromTableCollection(string fieldName, string tableName, int row) =>
            getTable(tableName)?.FieldCollectionTable?[row]?.getItemByName(fieldName);

        /// <summary>
        /// TableCollection is cast to CTableCollection because its clone is internal and not on the
        /// interface. A null part stays null in the copy.
        /// </summary>
        public IParameterList clone() => new CParameterListClass
        {
            FieldCollection = FieldCollection?.clone(),
            StructureCollection = StructureCollection?.clone(),
            TableCollection = ((CTableCollection)TableCollection)?.clone(),
            Attributes = Util.CloneAttributes(m_attributes),
        };

        public string toXMLString() => XPlmXml.Write(w => XPlmXml.WriteParameterList(w, this));
        public string toString() => XPlmDump.Dump(this);
    }

    public class CParameterListClass : CParameterList { }
}
