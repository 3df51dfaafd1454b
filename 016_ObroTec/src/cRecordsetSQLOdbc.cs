/*
 * SQL Server access over ODBC: a cRecordsetSQL whose factory methods return ODBC connections,
 * adapters, command builders and parameters. Before raw SQL runs, PrepareRAWSQL rewrites its named
 * @ placeholders into the positional ? markers that ODBC expects.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Data.Odbc;
using System.Data.Common;
using System.Text.RegularExpressions;
using XPlmComDataTypes;

namespace ObroTec
{
    internal class cRecordsetSQLOdbc : cRecordsetSQL, ciRecordset
    {
        protected override string PROVIDER_EXCEPTION_PREFIX { get { return "{MSSQL ADO.NET.ODBC}"; } }
        public cRecordsetSQLOdbc(string connString)
        {
            this.ConnectionString = connString;
            ObroTec.Log?.WriteDebug("Micosoft ODBC Provider [ADO.NET.ODBC] for MS SQL DB created.");
            ObroTec.Log?.WriteDebug("Connection String: " + this.ConnectionStringMasked);
        }
        public override IDbConnection CreateDbConnection()
        {
            return new OdbcConnection();
        }
        public override IDbDataAdapter CreateDbDataAdapter()
        {
            return new OdbcDataAdapter();
        }
        public override IDbDataAdapter CreateDbDataAdapter(string CommandText, IDbConnection Connection)
        {
            // The select command is bound to the recordset's current transaction, so reads made
            // through this adapter run inside an open transaction.
            return new OdbcDataAdapter(CommandText, (OdbcConnection)Connection) { SelectCommand = { Transaction = (OdbcTransaction)this.mDbTransaction } };
        }
        public override DbCommandBuilder CreateDBCommandBuilder(IDbDataAdapter lDbDataAdapter)
        {
            return new OdbcCommandBuilder((OdbcDataAdapter)lDbDataAdapter);
        }
        public override IDbDataParameter CreateDBParameter(string name)
        {
            return new OdbcParameter() { ParameterName = name };
        }

        public override void PrepareRAWSQL(IStructure piXplmStructureRAWParameters)
        {
            if (piXplmStructureRAWParameters != null)
            {
                Regex rx = new Regex(@"\@(\w+)");
                int parameterIndex = 0;
                this.mDbCommand.CommandText = rx.Replace(this.mDbCommand.CommandText, delegate (Match m)
                {
                    string parameter = m.Groups[1].Value;
                    object v = piXplmStructureRAWParameters.getFieldByName(parameter).Value;
                    string key = string.Format("{0}_{1}", parameter, parameterIndex++);
                    IDbDataParameter p;
                    // If it's a string or otherwise not an enumerable, treat as a single parameter
                    if (v is string || v is byte[] || !(v is IEnumerable))
                    {
                        p = CreateDBParameter(key);
                        p.Value = (v ?? DBNull.Value);
                        this.mDbCommand.Parameters.Add(p);
                        return "?";
                    }

                    var values = ((IEnumerable)v).Cast<object>();
                    int itemIndex = 0;
                    foreach (object item in values)
                    {
                        string itemKey = string.Format("{0}_{1}", key, itemIndex++);
                        p = CreateDBParameter(itemKey);
                        p.Value = (item ?? DBNull.Value);
                        this.mDbCommand.Parameters.Add(p);
                    }
                    // An empty list adds no parameters and leaves an empty string, such as "IN
                    // ()".
                    return string.Join(",", values.Select((_) => "?"));
                });

                if (ObroTec.Log != null) ObroTec.Log.WriteDebug("modified SQL: " + this.mDbCommand.CommandText);
            }
        }

        public override bool HasRowsDataReader(IDataReader dataReader)
        {
            return ((OdbcDataReader)dataReader).HasRows;
        }
    }
}
