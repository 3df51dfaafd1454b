// Runs each CRUD action of 016_ObroTec on a SQLite file and prints the rows it reads back.
// mono examples/ObroTecCrud/bin/Debug/net48/ObroTecCrud.exe [file.db]
using System;
using System.IO;
using XPlmComDataTypes;

namespace ObroTecCrud
{
    internal static class Program
    {
        /// <summary>
        /// Main sets this once before the first Run, and every request carries it in its header.
        /// </summary>
        static string connection;

        /// <summary>
        /// Builds one request document: an XPlmHeader structure naming the action, the database
        /// kind and the connection, plus the given table and, for raw SQL, a SQL_PARAMETER
        /// structure. It then prints every row of every table in the answer as name=value pairs,
        /// prefixed with the table name.
        /// </summary>
        static IXPlmDocument Run(string action, ITable table = null, string sql = null)
        {
            IXPlmDocument doc = new CXPlmDocumentClass();
            IStructure header = new CStructureClass { Name = "XPlmHeader" };
            header.FieldCollection.AddField("functionmodule", "CRUD_SQL");
            header.FieldCollection.AddField("Database", "SQLITE");
            header.FieldCollection.AddField("Connection", connection);
            header.FieldCollection.AddField("CRUDAction", action);
            // SQL_CONTENT is added even when sql is null, so every header has the same five
            // fields.
            header.FieldCollection.AddField("SQL_CONTENT", sql);
            doc.ParameterList.StructureCollection.Add(header);
            if (table != null) doc.ParameterList.TableCollection.Add(table);
            if (sql != null)
            {
                IStructure parameters = new CStructureClass { Name = "SQL_PARAMETER" };
                // minqty supplies the @minqty placeholder in the query that Main passes for the
                // SQL action.
                parameters.FieldCollection.AddField("minqty", 10);
                doc.ParameterList.StructureCollection.Add(parameters);
            }
            IXPlmDocument result = new ObroTec.ObroTec().Invoke(doc);
            Console.WriteLine("== " + action);
            foreach (ITable t in result.ParameterList.TableCollection)
                foreach (IFieldCollection row in t.FieldCollectionTable)
                {
                    Console.Write("  " + t.Name + ":");
                    foreach (IField f in row) Console.Write(" " + f.Name + "=" + f.StringValue);
                    Console.WriteLine();
                }
            return result;
        }

        static ITable Table(params IFieldCollection[] rows)
        {
            ITable table = new CTableClass { Name = "PARTS" };
            foreach (IFieldCollection r in rows) table.Add(r);
            return table;
        }

        static IFieldCollection Row(params object[] nameValues)
        {
            IFieldCollection row = new CFieldCollectionClass();
            // Arguments come as name, value pairs: Row("ID", "2", "QTY", "12") gives ID=2 and
            // QTY=12. A trailing name without a value is dropped by the i + 1 bound, and Row()
            // gives an empty row.
            for (int i = 0; i + 1 < nameValues.Length; i += 2) row.AddField((string)nameValues[i], nameValues[i + 1]);
            return row;
        }

        static int Main(string[] args)
        {
            string file = args.Length > 0 ? args[0] : Path.Combine(Path.GetTempPath(), "ObroTecCrud.db");
            // File.Delete does nothing when the file is missing, so each run starts from a new
            // database file.
            File.Delete(file);
            connection = "Data Source=" + file + ";";

            Run("CREATEDATABASE");
            IFieldCollection columns = Row("ID", "", "NAME", "", "QTY", "");
            // Column properties for CREATETABLE travel as attributes on the column fields, whose
            // own values here are empty strings.
            columns.getItemByName("ID").Attributes.AddField("IsAutoincremental", "true");
            columns.getItemByName("QTY").Attributes.AddField("DBType", "integer");
            Run("CREATETABLE", Table(columns));
            Run("CREATE", Table(Row("NAME", "Bolt", "QTY", "5"), Row("NAME", "Nut", "QTY", "10"), Row("NAME", "Washer", "QTY", "15")));
            Run("READ", Table(Row()));
            Run("UPDATE", Table(Row("ID", "2", "QTY", "12")));
            IFieldCollection filter = Row("QTY", "10");
            // The operator travels as an attribute of the filter field, with the field's value 10
            // as the operand.
            filter.getItemByName("QTY").Attributes.AddField("SQLWhereComparisonOperators", "GreaterThan");
            Run("READ", Table(filter));
            Run("DELETE", Table(Row("NAME", "Bolt")));
            Run("SQL", null, "SELECT ID, NAME, QTY FROM PARTS WHERE QTY > @minqty ORDER BY QTY DESC");
            return 0;
        }
    }
}
