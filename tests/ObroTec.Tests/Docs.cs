/*
 * Builds the XPlm documents that the CRUD_SQL function module takes and reads its answers. F, Row,
 * Values and Table nest fields into rows and rows into tables. Doc wraps tables under an
 * XPlmHeader structure that carries the database, connection and action, and Sql adds SQL_CONTENT
 * and an optional SQL_PARAMETER structure to such a document. Run hands each document to a newly
 * created ObroTec, Error unwraps reflection wrappers so an assertion sees the job's own exception,
 * and Column flattens one column of an answer table.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using XPlmComDataTypes;

namespace ObroTec.Tests
{
    // Builds the documents that ObroTec.Invoke takes and reads its answers.
    internal static class Docs
    {
        public static IField F(string name, object value, params string[] attributes)
        {
            IField field = new CFieldClass { Name = name, Value = value };
            // Attributes come as name/value pairs, and the test i + 1 < Length drops a trailing
            // name that has no value, so ("A", "B", "C") adds only A=B.
            for (int i = 0; i + 1 < attributes.Length; i += 2)
                field.Attributes.AddField(attributes[i], attributes[i + 1]);
            return field;
        }

        public static IFieldCollection Row(params IField[] fields)
        {
            IFieldCollection row = new CFieldCollectionClass();
            foreach (IField f in fields) row.Add(f);
            return row;
        }

        /// <summary>A value list for Between and In.</summary>
        public static IFieldCollection Values(params object[] values)
        {
            IFieldCollection list = new CFieldCollectionClass();
            foreach (object v in values) list.AddField("Value", v);
            return list;
        }

        public static ITable Table(string name, params IFieldCollection[] rows)
        {
            ITable table = new CTableClass { Name = name };
            foreach (IFieldCollection r in rows) table.Add(r);
            return table;
        }

        public static IXPlmDocument Doc(string database, string connection, string action, params ITable[] tables)
        {
            IXPlmDocument doc = new CXPlmDocumentClass();
            IStructure header = new CStructureClass { Name = "XPlmHeader" };
            header.FieldCollection.AddField("functionmodule", "CRUD_SQL");
            header.FieldCollection.AddField("Database", database);
            header.FieldCollection.AddField("Connection", connection);
            header.FieldCollection.AddField("CRUDAction", action);
            doc.ParameterList.StructureCollection.Add(header);
            foreach (ITable t in tables) doc.ParameterList.TableCollection.Add(t);
            return doc;
        }

        public static IXPlmDocument Sql(string database, string connection, string sql, params IField[] parameters)
        {
            // No tables are passed, so the TableCollection stays empty and the statement travels
            // in the header as SQL_CONTENT.
            IXPlmDocument doc = Doc(database, connection, "SQL");
            doc.ParameterList.getStructure("XPlmHeader").FieldCollection.AddField("SQL_CONTENT", sql);
            // With no parameters, no SQL_PARAMETER structure is added at all, rather than an empty
            // one.
            if (parameters.Length > 0)
            {
                IStructure p = new CStructureClass { Name = "SQL_PARAMETER" };
                foreach (IField f in parameters) p.FieldCollection.Add(f);
                doc.ParameterList.StructureCollection.Add(p);
            }
            return doc;
        }

        public static IXPlmDocument Run(IXPlmDocument doc) => new global::ObroTec.ObroTec().Invoke(doc);

        /// <summary>Runs the document and gives the message of the error that it raises.</summary>
        public static string Error(IXPlmDocument doc)
        {
            Exception ex = Xunit.Assert.Throws<Exception>(() =>
            {
                // An exception raised inside a reflective call arrives wrapped in
                // TargetInvocationException. Rethrowing the inner one lets
                // Assert.Throws<Exception> match, because Throws requires exactly the type
                // Exception and not a subclass.
                try { Run(doc); }
                catch (TargetInvocationException tie) { throw tie.InnerException; }
            });
            return ex.Message;
        }

        /// <summary>The value of one column in every row of the answer's table.</summary>
        public static List<string> Column(IXPlmDocument result, string table, string column) =>
            result.ParameterList.TableCollection.getItemByName(table).FieldCollectionTable
                .Select(r => r.getItemByName2(column)).ToList();
    }
}
