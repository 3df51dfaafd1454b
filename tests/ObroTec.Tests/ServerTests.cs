using System;
using System.IO;
using System.Net.Sockets;
using Xunit;
using static ObroTec.Tests.Docs;

namespace ObroTec.Tests
{
    // Jobs against the servers that .ci/databases.sh installs and starts (see the connection strings below;
    // the environment variables OBROTEC_PG_ODBC, OBROTEC_FIREBIRD and OBROTEC_FIREBIRD_ODBC override them).
    public class ServerTests
    {
        static string Env(string name, string fallback) => Environment.GetEnvironmentVariable(name) ?? fallback;

        static readonly string PgOdbc = Env("OBROTEC_PG_ODBC",
            "Driver={PostgreSQL Unicode};Server=127.0.0.1;Port=5432;Database=obrotec;Uid=obrotec;Pwd=obrotec;");
        internal static readonly string Firebird = Env("OBROTEC_FIREBIRD",
            "DataSource=127.0.0.1;Port=3050;Database=/var/lib/firebird/3.0/data/obrotec.fdb;User=OBROTEC;Password=obrotec;Role=RDB$ADMIN;");
        internal static readonly string FirebirdOdbc = Env("OBROTEC_FIREBIRD_ODBC",
            "Driver=Firebird;Dbname=127.0.0.1:/var/lib/firebird/3.0/data/obrotec.fdb;Uid=OBROTEC;Pwd=obrotec;Role=RDB$ADMIN;");

        static void Drop(string database, string connection, string table)
        {
            try { Run(Sql(database, connection, "DROP TABLE " + table)); } catch (Exception) { }
        }

        static string NewTable() => "OT" + Guid.NewGuid().ToString("N").Substring(0, 10).ToUpperInvariant();

        // MSSQL-ODBC pointed at PostgreSQL: the statements the two share. The T-SQL primary key clause and
        // IDENTITY are not among them, so the key comes from given SQL and the rows bring their IDs; nor is
        // "DELETE table WHERE" without FROM.
        [Fact]
        public void MssqlOdbc_OnPostgreSql_AllJobs()
        {
            string table = NewTable();
            try
            {
                new CrudScenario
                {
                    Database = "MSSQL-ODBC", Connection = PgOdbc, TableName = table, AutoIncrement = false, Delete = false,
                    AfterCreateTable = "ALTER TABLE " + table + " ADD PRIMARY KEY (ID)",
                }.RunAll();
            }
            finally { Drop("MSSQL-ODBC", PgOdbc, table); }
        }

        [FirebirdFact]
        public void Firebird_AllJobs()
        {
            string table = NewTable();
            try { new CrudScenario { Database = "FIREBIRD", Connection = Firebird, TableName = table }.RunAll(); }
            finally { Drop("FIREBIRD", Firebird, table); }
        }

        [FirebirdOdbcFact]
        public void FirebirdOdbc_AllJobs()
        {
            string table = NewTable();
            try { new CrudScenario { Database = "FIREBIRD-ODBC", Connection = FirebirdOdbc, TableName = table }.RunAll(); }
            finally { Drop("FIREBIRD-ODBC", FirebirdOdbc, table); }
        }
    }

    // Firebird is optional in .ci/databases.sh: its tests skip when no server listens on 127.0.0.1:3050.
    public sealed class FirebirdFactAttribute : FactAttribute
    {
        public FirebirdFactAttribute()
        {
            try { using (new TcpClient("127.0.0.1", 3050)) { } }
            catch (SocketException) { Skip = "No Firebird server on 127.0.0.1:3050 (.ci/databases.sh could not start one)."; }
        }
    }

    // Debian ships no Firebird ODBC driver: the test skips unless a driver named Firebird is registered.
    public sealed class FirebirdOdbcFactAttribute : FactAttribute
    {
        public FirebirdOdbcFactAttribute()
        {
            bool driver = File.Exists("/etc/odbcinst.ini") && File.ReadAllText("/etc/odbcinst.ini").Contains("[Firebird]");
            if (!driver) Skip = "No Firebird ODBC driver is registered in /etc/odbcinst.ini (Debian has none).";
            else if (new FirebirdFactAttribute().Skip != null) Skip = new FirebirdFactAttribute().Skip;
        }
    }
}
