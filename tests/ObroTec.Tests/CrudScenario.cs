using System.Collections.Generic;
using System.Linq;
using XPlmComDataTypes;
using Xunit;
using static ObroTec.Tests.Docs;

namespace ObroTec.Tests
{
    // The jobs CREATETABLE, CREATE, READ, UPDATE, DELETE and SQL, run one after the other on one database.
    internal sealed class CrudScenario
    {
        public string Database, Connection, TableName;
        /// <summary>The table gets an autoincrement ID (else ID is a plain integer given by the rows).</summary>
        public bool AutoIncrement = true;
        /// <summary>SQL run after CREATETABLE (e.g. a primary key where the dialect's own is not taken).</summary>
        public string AfterCreateTable;
        /// <summary>The DELETE that the code writes is taken (MSSQL's "DELETE table WHERE" is T-SQL only).</summary>
        public bool Delete = true;

        IXPlmDocument Job(string action, params ITable[] tables) => Run(Doc(Database, Connection, action, tables));

        List<string> Names(params IField[] filter) => Names(Row(filter));

        List<string> Names(IFieldCollection filter)
        {
            IXPlmDocument result = Job("READ", Table(TableName, filter));
            return Column(result, TableName, "NAME");
        }

        static void Same(IEnumerable<string> expected, IEnumerable<string> actual) =>
            Assert.Equal(expected.OrderBy(s => s), actual.OrderBy(s => s));

        public void RunAll()
        {
            // CREATETABLE: the first row's fields and their attributes give the columns (an autoincrement column takes no length).
            IField id = AutoIncrement ? F("ID", "", "IsAutoincremental", "true", "DBTypeLength", "10") : F("ID", "", "DBType", "integer", "IsNullable", "false");
            IXPlmDocument created = Job("CREATETABLE", Table(TableName, Row(id,
                F("NAME", "", "DBType", "string", "DBTypeLength", "40"), F("QTY", "", "DBType", "integer"))));
            Assert.Equal(new[] { "ID", "NAME", "QTY" },
                created.ParameterList.TableCollection.getItemByName(TableName).FieldCollectionTable[1].Select(f => f.Name));
            if (AfterCreateTable != null) Run(Sql(Database, Connection, AfterCreateTable));

            // CREATE: one INSERT per row; the autoincrement value comes back in the row.
            var rows = new[] { ("Bolt", 5), ("Nut", 10), ("Washer", 15), ("O'Ring", 20) };
            ITable insert = Table(TableName, rows.Select((r, i) => AutoIncrement
                ? Row(F("NAME", r.Item1), F("QTY", r.Item2.ToString()))
                : Row(F("ID", (i + 1).ToString()), F("NAME", r.Item1), F("QTY", r.Item2.ToString()))).ToArray());
            IXPlmDocument inserted = Job("CREATE", insert);
            Assert.Equal(new[] { "1", "2", "3", "4" }, Column(inserted, TableName, "ID"));

            // READ: each comparison operator, And/Or/AndNot, order, offset and fetch.
            Same(new[] { "Bolt", "Nut", "Washer", "O'Ring" }, Names());
            Same(new[] { "Nut" }, Names(F("QTY", "10")));
            Same(new[] { "O'Ring" }, Names(F("NAME", "O'Ring", "SQLWhereComparisonOperators", "EqualsTo")));
            Same(new[] { "Bolt", "Washer", "O'Ring" }, Names(F("QTY", "10", "SQLWhereComparisonOperators", "NotEqual")));
            Same(new[] { "Washer", "O'Ring" }, Names(F("QTY", "10", "SQLWhereComparisonOperators", "GreaterThan")));
            Same(new[] { "Nut", "Washer", "O'Ring" }, Names(F("QTY", "10", "SQLWhereComparisonOperators", "GreaterThanOrEqual")));
            Same(new[] { "Bolt" }, Names(F("QTY", "10", "SQLWhereComparisonOperators", "LessThan")));
            Same(new[] { "Bolt", "Nut" }, Names(F("QTY", "10", "SQLWhereComparisonOperators", "LessThanOrEqual")));
            Same(new[] { "Nut", "Washer" }, Names(F("QTY", Values("10", "15"), "SQLWhereComparisonOperators", "Between")));
            Same(new[] { "Bolt", "Nut" }, Names(F("NAME", "%t", "SQLWhereComparisonOperators", "Like")));
            Same(new[] { "Bolt", "O'Ring" }, Names(F("QTY", Values("5", "20"), "SQLWhereComparisonOperators", "In")));
            Same(new string[0], Names(F("NAME", "")));      // an empty value asks for NULL
            Same(new[] { "Bolt", "O'Ring" }, Names(F("NAME", "Bolt"), F("QTY", "20", "SQLWhereOperators", "Or")));
            Same(new[] { "Washer", "O'Ring" }, Names(F("QTY", "10", "SQLWhereComparisonOperators", "GreaterThanOrEqual"),
                F("NAME", "Nut", "SQLWhereOperators", "AndNot")));
            Same(new[] { "Nut" }, Names(F("QTY", "10", "SQLWhereComparisonOperators", "GreaterThanOrEqual"),
                F("NAME", "%u%", "SQLWhereComparisonOperators", "Like", "SQLWhereOperators", "And")));
            IFieldCollection page = Row();
            page.Attributes.AddField("SQLOrderByList", "QTY DESC");
            page.Attributes.AddField("SQLOffset", "1");
            page.Attributes.AddField("SQLFetch", "2");
            Assert.Equal(new[] { "Washer", "Nut" }, Names(page));

            // UPDATE: the key column goes to WHERE, the others to SET.
            Job("UPDATE", Table(TableName, Row(F("ID", "2"), F("QTY", "11"), F("NAME", "Hex Nut"))));
            Same(new[] { "Hex Nut" }, Names(F("QTY", "11")));

            // DELETE: every given column goes to WHERE.
            if (Delete)
            {
                Job("DELETE", Table(TableName, Row(F("NAME", "Bolt"), F("QTY", "5"))));
                Same(new[] { "Hex Nut", "Washer", "O'Ring" }, Names());
            }

            // SQL: given SQL with named parameters.
            IXPlmDocument sql = Run(Sql(Database, Connection,
                "SELECT NAME FROM " + TableName + " WHERE QTY > @minqty AND NAME <> @name ORDER BY QTY",
                F("minqty", 12), F("name", "Washer")));
            Assert.Equal(new[] { "O'Ring" }, Column(sql, "SQL_RESULT", "NAME"));
            Assert.Contains(sql.ParameterList.getStructure("DBConnectorExecutedCommands").FieldCollection,
                f => f.StringValue.Contains("WHERE QTY >"));
        }
    }
}
