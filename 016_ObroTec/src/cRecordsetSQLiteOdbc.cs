/*
 * SQLite access over ODBC, built on cRecordsetSQLite. It swaps in ODBC connections, adapters,
 * command builders and parameters, and keeps the live objects in its own auto-properties. Raw SQL
 * has its @name placeholders expanded into positional ? markers. Database creation and row
 * insertion are redone here: a PWD= password is reported but not applied, and the new row's id
 * comes from last_insert_rowid(). The constructor only stores the connection string and warns when
 * it holds a PWD= value.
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
using WelriVik;

namespace ObroTec
{
    internal class cRecordsetSQLiteOdbc : cRecordsetSQLite, ciRecordset
    {
        protected override string PROVIDER_EXCEPTION_PREFIX { get { return "{SQLite ADO.NET.ODBC}"; } }
        public cRecordsetSQLiteOdbc(string connString)
        {
            this.ConnectionString = connString;
            ObroTec.Log?.WriteDebug("Werner's SQLite ODBC driver via Microsoft ODBC [ADO.NET.ODBC] created.");
            ObroTec.Log?.WriteDebug("Connection String: " + this.ConnectionStringMasked);
            if (!string.IsNullOrEmpty(cRecordset.mtExtractToken(connString, "PWD=", ";"))) ObroTec.Log?.WriteWarning("Connectionstring contains Password for encrypted database, but ODBC Provider for SQLite support password when DB built with SEE support!");
        }

        /// <summary>
        /// These overrides are plain auto-properties, so the connection, command, reader, adapter
        /// and builder used by the base logic are stored here.
        /// </summary>
        protected override IDbConnection mDbConnection { get; set; }
        protected override IDbCommand mDbCommand { get; set; }
        protected override IDataReader mDataReader { get; set; }
        protected override IDbDataAdapter mDbDataAdapter { get; set; }
        protected override DbCommandBuilder mDbCommandBuilder { get; set; }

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
            // The adapter's select command is given the current transaction so that reads see
            // uncommitted changes made in it.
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
                    // If it's a string, a byte array or otherwise not an enumerable, treat as a single parameter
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
                    // The items are enumerated a second time here, so the number of markers
                    // matches the parameters added in the loop above.
                    return string.Join(",", values.Select((_) => "?"));
                });

                if (ObroTec.Log != null) ObroTec.Log.WriteDebug("modified SQL: " + this.mDbCommand.CommandText);
            }
        }

        public override bool HasRowsDataReader(IDataReader dataReader)
        {
            return ((OdbcDataReader)dataReader).HasRows;
        }

        /// <summary>
        /// Returns one table, "Action CreateDatabase", with the Data Source, Password and FileName
        /// fields. It returns an empty collection when the connection string has no Database=
        /// value.
        /// </summary>
        public override ITableCollection ActionCreateDatabase()
        {
            CTableCollection pTableCollection = new CTableCollectionClass();
            CTable xtable = null;
            CFieldCollection xchangedPairs = null;
            string dataSource = null;
            string password = null;
            string filename = null;

            try
            {
                ObroTec.Log?.WriteDebug("Input ConnectionString: " + ConnectionStringMasked);
                dataSource = cRecordset.mtExtractToken(ConnectionString, "Database=", ";");
                if (string.IsNullOrEmpty(dataSource))
                {
                    ObroTec.Log?.WriteError("ConnectionString doesn't contain mandatory field 'Database'. Action CreateDatabase will be interrupted!");
                    return pTableCollection;
                }

                // The connection is opened or reopened before the result is built, so a connection
                // failure is thrown rather than reported in the table.
                CreateOrReopenClosedConnection();

                password = cRecordset.mtExtractToken(ConnectionString, "PWD=", ";");
                if (string.IsNullOrEmpty(password))
                {
                    ObroTec.Log?.WriteDebug("Database will be created without password.");
                }
                else
                {
                    ObroTec.Log?.WriteWarning("ODBC Provider doesn't support encrypting with password! Database will be created without password.");
                    // The password is cleared, so the returned Password field is empty whenever
                    // PWD= was given.
                    password = "";
                }

                xtable = new CTableClass
                {
                    Name = "Action CreateDatabase",
                    FieldCollectionTable = new CFieldCollectionTableClass(),
                };
                xchangedPairs = new CFieldCollectionClass();
                xchangedPairs.Add(new CFieldClass { Name = "Data Source", Value = dataSource });
                xchangedPairs.Add(new CFieldClass { Name = "Password", Value = password });
                xchangedPairs.Add(new CFieldClass { Name = "FileName", Value = filename });

                xtable.Add(xchangedPairs);
                pTableCollection.Add(xtable);
                return pTableCollection;
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Builds and runs one INSERT and reports the affected row count through ptOutput. Returns
        /// false when the initial check fails or when an error happens outside a transaction.
        /// </summary>
        public override bool ActionCreate(string ptTable, ref IFieldCollection pAutoincrementalKeys, ref IFieldCollection pxColumnsValues, ref int ptOutput)
        {
            string SQLInsertCommand = null;
            string columnNames = string.Empty;
            string columnValues = string.Empty;
            string id = string.Empty;

            try
            {
                if (!this.InitialCheckActionCreate(ptTable, pxColumnsValues)) return false;

                ptOutput = 0;

                ObroTec.Log?.WriteDebug("Input value Table = " + ptTable);
                ObroTec.Log?.WriteDebug("Input value ColumnsValues Collection = ", pxColumnsValues);

                // Each value goes into the statement as its StringValue text, so values must
                // already be in SQL literal form. For example, Name="'abc'" and Age="5" give
                // "(<Name>, <Age>) VALUES ('abc', 5)".
                foreach (CField field in pxColumnsValues)
                {
                    if (!string.IsNullOrEmpty(columnNames)) columnNames += ", ";
                    columnNames += GetSQLFormatColumnName(field.Name);
                    if (!string.IsNullOrEmpty(columnValues)) columnValues += ", ";
                    columnValues += field.StringValue;
                }

                SQLInsertCommand = "INSERT INTO " + GetSQLFormatTableName(ptTable) + "(" + columnNames + ") VALUES (" + columnValues + ")";
                ObroTec.Log?.WriteDebug("SQL INSERT Statement: " + SQLInsertCommand);
                ptOutput = this.ExecuteNonQuery(SQLInsertCommand);
                ObroTec.Log?.WriteDebug("Result after command execution: " + ptOutput);

                // add ROWID of SQLite where record has been inserted
                id = ExecuteScalar("SELECT last_insert_rowid() AS recordID");
                if (pAutoincrementalKeys.Count > 0)
                {
                    // Only the key at index 1 is filled. It is then appended to pxColumnsValues,
                    // so the caller sees the generated id among the inserted values.
                    pAutoincrementalKeys[1].Value = id;
                    pxColumnsValues.Add(pAutoincrementalKeys[1]);
                    ObroTec.Log?.WriteDebug("Created new row; AUTOINCREMENT column [" + pAutoincrementalKeys[1].Name + "] contains new value = " + id);
                }
                else
                {
                    ObroTec.Log?.WriteDebug("Created new row (no AUTOINCREMENT column defined). Implicite SQLite column rowid = " + id);
                }
                return true;
            }
            catch (Exception ex)
            {
                // Inside a transaction the error is rethrown so that the caller can react to it;
                // otherwise it is logged and reported as false.
                if (this.IsDbTransactionActive) throw;
                ObroTec.Log?.WriteError("Exception occured: " + ex.ToString());
                return false;
            }
        }
    }
}
