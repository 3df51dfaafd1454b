using System.Collections.Generic;

namespace XPlmComDataTypes
{
    // The suite's data types. Every collection is 1-based: the indexer takes 1..Count and gives
    // null outside that range. Every object carries Attributes, a field collection of its own.

    public interface IField
    {
        int Id { get; }
        string Name { get; set; }
        object Value { get; set; }
        /// <summary>The value as text; "" for null.</summary>
        string StringValue { get; }
        IFieldCollection Attributes { get; set; }
        string toXMLString();
        string toString();
    }

    public interface IFieldCollection : IEnumerable<IField>
    {
        int Id { get; }
        int Count { get; }
        IField this[int index] { get; }
        IFieldCollection Attributes { get; set; }
        /// <summary>Appends the field itself (not a copy) and returns it.</summary>
        IField Add(IField field);
        /// <summary>Appends a new field and returns it.</summary>
        IField AddField(string name, object value);
        /// <summary>Appends the fields of another collection (the same objects).</summary>
        void Add2(IFieldCollection fields);
        /// <summary>The first field of that name (case ignored), null when there is none.</summary>
        IField getItemByName(string name);
        /// <summary>The string value of the first field of that name, "" when there is none.</summary>
        string getItemByName2(string name);
        void RemoveByName(string name);
        /// <summary>Sets the value of each field of that name, or appends a copy where the name is new.</summary>
        void Update(IFieldCollection fields);
        void Update2(IField field);
        IFieldCollection clone();
        string toXMLString();
        string toString();
    }

    public interface IFieldCollectionTable : IEnumerable<IFieldCollection>
    {
        int Id { get; }
        int Count { get; }
        IFieldCollection this[int index] { get; }
        IFieldCollection Attributes { get; set; }
        IFieldCollection Add(IFieldCollection row);
        /// <summary>Removes the row at the 1-based index.</summary>
        void Remove(int index);
        /// <summary>Appends the rows of another table (the same objects).</summary>
        void Update(IFieldCollectionTable table);
        /// <summary>The first row whose field of that name has the value's string form, else null.</summary>
        IFieldCollection getItemFromField(string fieldName, object value);
        IFieldCollectionTable clone();
        string toXMLString();
    }

    public interface IStructure
    {
        int Id { get; }
        string Name { get; set; }
        IFieldCollection FieldCollection { get; set; }
        IFieldCollection Attributes { get; set; }
        IField Add(IField field);
        void Add2(IFieldCollection fields);
        IField getFieldByName(string name);
        /// <summary>Updates the fields from another structure as IFieldCollection.Update does.</summary>
        void Update(IStructure structure);
        IStructure clone();
    }

    public interface IStructureCollection : IEnumerable<IStructure>
    {
        int Id { get; }
        int Count { get; }
        IStructure this[int index] { get; }
        IFieldCollection Attributes { get; set; }
        IStructure Add(IStructure structure);
        void Add2(IStructureCollection structures);
        IStructure getItemByName(string name);
        IField getFieldByName(string fieldName, string structureName);
        void RemoveByName(string name);
        IStructureCollection clone();
        string toString();
    }

    public interface ITable
    {
        int Id { get; }
        string Name { get; set; }
        IFieldCollectionTable FieldCollectionTable { get; set; }
        IFieldCollection Attributes { get; set; }
        IFieldCollection Add(IFieldCollection row);
    }

    public interface ITableCollection : IEnumerable<ITable>
    {
        int Id { get; }
        int Count { get; }
        ITable this[int index] { get; }
        IFieldCollection Attributes { get; set; }
        ITable Add(ITable table);
        void Add2(ITableCollection tables);
        ITable getItemByName(string name);
    }

    public interface IParameterList
    {
        int Id { get; }
        IFieldCollection FieldCollection { get; set; }
        IStructureCollection StructureCollection { get; set; }
        ITableCollection TableCollection { get; set; }
        IFieldCollection Attributes { get; set; }
        IStructure getStructure(string name);
        ITable getTable(string name);
        IField getFieldFromFieldCollection(string fieldName);
        IField getFieldFromStructureCollection(string fieldName, string structureName);
        /// <summary>The field in the 1-based row of the table, null when any part is missing.</summary>
        IField getFieldFromTableCollection(string fieldName, string tableName, int row);
        IParameterList clone();
        /// <summary>The parameter-list XML: a Parameter element.</summary>
        string toXMLString();
        string toString();
    }

    public interface IXPlmDocument
    {
        int Id { get; }
        IParameterList ParameterList { get; set; }
        IXPlmDocumentCollection Children { get; set; }
        IFieldCollection Attributes { get; set; }
        /// <summary>The document whose Children this one was first added to, null at the top.</summary>
        IXPlmDocument Father { get; }
        /// <summary>This document followed by all documents below it, depth first.</summary>
        IXPlmDocumentCollection Flat { get; }
        IXPlmDocument clone();
        /// <summary>The document XML; depth limits the levels of children written (-1: all).</summary>
        string toXMLString(int depth = -1);
    }

    public interface IXPlmDocumentCollection : IEnumerable<IXPlmDocument>
    {
        int Id { get; }
        int Count { get; }
        IXPlmDocument this[int index] { get; }
        IFieldCollection Attributes { get; set; }
        IXPlmDocument Add(IXPlmDocument document);
        /// <summary>Removes and returns the document at the 1-based index.</summary>
        IXPlmDocument Remove(int index);
        string toXMLString(int depth = -1);
    }

    // Types that 018 EvtaVia names only.
    public interface IFieldApproval { }
    public interface IApprovalDefinitionList { }

    // Enums that 013 imports; no member of them is named there.
    public enum XPlmDataType { }
    public enum XPlmCardinality { }
    public enum XPlmLanguage { }
}
