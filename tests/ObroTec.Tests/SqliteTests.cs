/*
 * Runs CREATEDATABASE for SQLite through both the native and the ODBC connector, each against a
 * fresh temporary file. Each test checks that the file appears and is reported back, then runs the
 * shared CRUD scenario on it, and deletes the file afterwards whether the test passes or not.
 */
using System.IO;
using XPlmComDataTypes;
using Xunit;
using static ObroTec.Tests.Docs;

namespace ObroTec.Tests
{
    public class SqliteTests
    {
        /// <summary>
        /// A random file name in the temp folder keeps the two tests, and repeated runs, from
        /// sharing one database file.
        /// </summary>
        static string NewFile() => Path.Combine(Path.GetTempPath(), "obrotec-" + Path.GetRandomFileName() + ".db");

        [Fact]
        public void Sqlite_CreateDatabaseAndAllJobs()
        {
            string file = NewFile();
            string conn = "Data Source=" + file + ";";
            try
            {
                IXPlmDocument db = Run(Doc("SQLITE", conn, "CREATEDATABASE"));
                Assert.True(File.Exists(file));
                // The native answer reports the full path under FileName, so it is compared with
                // GetFullPath.
                Assert.Equal(Path.GetFullPath(file), Column(db, "Action CreateDatabase", "FileName")[0]);
                new CrudScenario { Database = "SQLITE", Connection = conn, TableName = "PARTS" }.RunAll();
            }
            finally { File.Delete(file); }
        }

        [Fact]
        public void SqliteOdbc_CreateDatabaseAndAllJobs()
        {
            string file = NewFile();
            string conn = "Driver=SQLite3;Database=" + file + ";";
            try
            {
                IXPlmDocument db = Run(Doc("SQLITE-ODBC", conn, "CREATEDATABASE"));
                Assert.True(File.Exists(file));
                // The ODBC answer gives the path under Data Source exactly as the connection
                // string holds it, so it is compared with file unchanged.
                Assert.Equal(file, Column(db, "Action CreateDatabase", "Data Source")[0]);
                new CrudScenario { Database = "SQLITE-ODBC", Connection = conn, TableName = "PARTS" }.RunAll();
            }
            finally { File.Delete(file); }
        }
    }
}
