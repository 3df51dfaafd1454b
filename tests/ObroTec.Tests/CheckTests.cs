using System.IO;
using XPlmComDataTypes;
using Xunit;
using static ObroTec.Tests.Docs;

namespace ObroTec.Tests
{
    // The checks that the code makes before it touches the database, and the rollback that follows a refused row.
    public class CheckTests
    {
        [Fact]
        public void Invoke_RefusesMissingInputHeaderAndFunctionModule()
        {
            Assert.Contains("Input not set", Error(null));
            Assert.Contains("XPlmHeader not set", Error(new CXPlmDocumentClass()));

            IXPlmDocument doc = Doc("SQLITE", "Data Source=x.db", "READ");
            doc.ParameterList.getStructure("XPlmHeader").FieldCollection.RemoveByName("functionmodule");
            Assert.Contains("functionmodule not set", Error(doc));

            doc.ParameterList.getStructure("XPlmHeader").FieldCollection.AddField("functionmodule", "CRUD_NoSuch");
            Assert.Equal("Invoke - FunctionModule CRUD_NoSuch not found. Invoke canceled.", Error(doc));
        }

        [Fact]
        public void Sqlite_RefusesBadTablesConditionsOperatorsAndSql()
        {
            string file = Path.Combine(Path.GetTempPath(), "obrotec-" + Path.GetRandomFileName() + ".db");
            string conn = "Data Source=" + file;
            try
            {
                // CREATETABLE: a table needs a name and a row of columns.
                Assert.Contains("not defined Table name", Error(Doc("SQLITE", conn, "CREATETABLE", Table("", Row(F("A", ""))))));
                Assert.Contains("doesn't contain FieldCollection", Error(Doc("SQLITE", conn, "CREATETABLE", Table("T"))));

                Run(Doc("SQLITE", conn, "CREATETABLE", Table("T", Row(F("ID", "", "IsAutoincremental", "true"),
                    F("NAME", ""), F("QTY", "", "DBType", "integer")))));
                Run(Doc("SQLITE", conn, "CREATE", Table("T", Row(F("NAME", "a"), F("QTY", "1")), Row(F("NAME", "b"), F("QTY", "2")))));

                // UPDATE needs the key for its WHERE and something to set; DELETE needs a condition.
                Assert.Contains("not set PrimaryKey", Error(Doc("SQLITE", conn, "UPDATE", Table("T", Row(F("NAME", "c"))))));
                Assert.Contains("none column will be updated", Error(Doc("SQLITE", conn, "UPDATE", Table("T", Row(F("ID", "1"))))));
                Assert.Contains("without WHERE condition is not allowed", Error(Doc("SQLITE", conn, "DELETE", Table("T", Row()))));

                // Unknown operators and non-numeric values for numeric columns.
                Assert.Contains("cannot recognize comparison operator [Near]",
                    Error(Doc("SQLITE", conn, "READ", Table("T", Row(F("QTY", "1", "SQLWhereComparisonOperators", "Near"))))));
                Assert.Contains("cannot recognize WHERE operator [Xor]",
                    Error(Doc("SQLITE", conn, "READ", Table("T", Row(F("QTY", "1", "SQLWhereOperators", "Xor"))))));
                Assert.Contains("expects a numeric value",
                    Error(Doc("SQLITE", conn, "READ", Table("T", Row(F("QTY", "1; DROP TABLE T"))))));

                // SQL needs a command.
                Assert.Contains("It's not defined SQL command!", Error(Sql("SQLITE", conn, "")));

                // A refused row rolls back the rows of the same transaction: the first row's update is gone.
                Assert.Contains("not set PrimaryKey", Error(Doc("SQLITE", conn, "UPDATE",
                    Table("T", Row(F("ID", "1"), F("NAME", "changed")), Row(F("NAME", "no key"))))));
                Assert.Equal(new[] { "a", "b" }, Column(Run(Sql("SQLITE", conn, "SELECT NAME FROM T ORDER BY ID")), "SQL_RESULT", "NAME"));
            }
            finally { File.Delete(file); }
        }
    }
}
