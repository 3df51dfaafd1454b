/*
 * Provides an abstract ADO.NET recordset base that turns XPLM table and field collections into SQL
 * SELECT, INSERT, UPDATE and DELETE statements, runs them and also runs raw SQL. Subclasses supply
 * the provider pieces: connection, adapter, command builder, parameters, SELECT composition,
 * INSERT execution and the reader row check. Every action first calls
 * CreateOrReopenClosedConnection, which lazily opens the shared connection and gives each call a
 * fresh or reset command bound to the current transaction. Table schemas are read with GetDBSchema
 * and decide quoting, key and autoincrement handling. IsDbTransactionActive sets the error policy:
 * when true errors are thrown, otherwise they are logged and the action returns false or its
 * input.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using System.Data;
using XPlmComDataTypes;
using System.Data.Common;

namespace ObroTec
{
    internal abstract class cRecordsetDefault : ciRecordset
    {
        #region Definition Vars

        // Parameter
        protected string mtConnectionString;
        /// <summary>
        /// Command timeout in seconds. A value of zero or less makes mGetConnection read it from
        /// the CommandTimeout setting, falling back to 300.
        /// </summary>
        protected int miCommandTimeOut;          // in second

        /// <summary>
        /// Provider label put into the message that ActionCreateDatabase logs. Subclasses override
        /// it to name their database.
        /// </summary>
        protected virtual string PROVIDER_EXCEPTION_PREFIX { get { return "{UNKNOWN_DB ADO.NET}"; } }

        //Daten
        protected DataSet mDataSet;
        /// <summary>
        /// Table behind the cursor members Read, MoveNext, MoveFirst, MoveLast, MovePrevious and
        /// Recordcount. It must be set before any of them is called, because each one reads its
        /// Rows collection directly.
        /// </summary>
        protected DataTable mDataTableReadOnly;
        protected DataRow mRow;
        /// <summary>
        /// Names of metadata columns in a provider's column schema table. They are virtual so a
        /// provider can return its own spelling.
        /// </summary>
        protected virtual string SCHEMA_COLUMN_METADATA_COLUMNNAME { get { return "ColumnName"; } }
        protected virtual string SCHEMA_COLUMN_METADATA_ISUNIQUE { get { return "IsUnique"; } }
        protected virtual string SCHEMA_COLUMN_METADATA_ISAUTOINCREMENT { get { return "IsAutoincrement"; } }
        protected virtual string SCHEMA_COLUMN_METADATA_ISKEY { get { return "IsKey"; } }
        protected virtual string SCHEMA_COLUMN_METADATA_DATATYPE { get { return "DataType"; } }

        // Stati
        protected int mlRowCounter;
        protected bool mbEOF;

        /// <summary>
        /// Session id returned by GetSID. This class only overwrites it with -2 or -1 when there is
        /// no connection object or the connection is not open.
        /// </summary>
        protected long mlSID;

        #endregion
        #region Definition DbProvider variable

        // common variable for needs System.Data
        // variable types are in needs .NET interface
        protected virtual IDbConnection mDbConnection { get; set; }
        protected virtual IDbCommand mDbCommand { get; set; }
        protected virtual IDbTransaction mDbTransaction { get; set; }
        /// <summary>
        /// Chooses the error policy of the whole class. When true, CreateOrReopenClosedConnection
        /// begins a transaction on every newly opened connection, and the checks and actions throw
        /// instead of logging and returning false.
        /// </summary>
        protected virtual bool IsDbTransactionActive { get { return false; } }
        // true where the provider's INSERT binds the column values as parameters instead of SQL literals
        protected virtual bool IsInsertValueBound { get { return false; } }
        protected virtual IDbDataAdapter mDbDataAdapter { get; set; }
        protected virtual IDataReader mDataReader { get; set; }
        protected virtual DbCommandBuilder mDbCommandBuilder { get; set; }
        #endregion
        #region Methodes

        #region Internal Methodes

        protected cRecordsetDefault()
        {
        }

        #region DbProvider Methodes

        /// <summary>
        /// Factory methods each concrete provider must implement. This class creates every
        /// connection, adapter, command builder and parameter only through them.
        /// </summary>
        public abstract IDbConnection CreateDbConnection();

        public abstract IDbDataAdapter CreateDbDataAdapter();

        public abstract IDbDataAdapter CreateDbDataAdapter(string CommandText, IDbConnection Connection);
        
        public abstract DbCommandBuilder CreateDBCommandBuilder(IDbDataAdapter lDbDataAdapter);

        public abstract IDbDataParameter CreateDBParameter(string name);

        public abstract IDbDataParameter CreateDBParameter(string name, DbType type, ParameterDirection direction);

        /// <summary>
        /// Called by ActionRAWSQL after CommandText is set and before ExecuteReader, so the
        /// provider can attach parameters from the raw-parameter structure to mDbCommand.
        /// </summary>
        public abstract void PrepareRAWSQL(IStructure piXplmStructureRAWParameters);

        /// <summary>
        /// Lets each provider decide whether a freshly executed reader has rows. ActionRead and
        /// ActionRAWSQL skip the read loop when it returns false.
        /// </summary>
        public abstract bool HasRowsDataReader(IDataReader dataReader);

        #endregion



        /// <summary>
        /// Ensures an open connection and a clean command before each statement. A null or closed
        /// connection is replaced: mGetConnection sets the timeout, a new connection opens with
        /// mtConnectionString, and a transaction begins if IsDbTransactionActive. An existing
        /// command is Reset for SQLite, otherwise disposed and recreated, so no CommandText or
        /// parameters carry over from the previous call. The command is then bound to
        /// mDbTransaction, which may be null. Returns true on success; on failure it logs, closes
        /// and disposes what exists, and rethrows.
        /// </summary>
        protected virtual bool CreateOrReopenClosedConnection()
        {

            try
            {
                if (mDbConnection == null // if connection is null or closed => open connection 
                        || mDbConnection.State == ConnectionState.Closed)
                {
                    mGetConnection();
                    mDbConnection = CreateDbConnection();
                    mDbConnection.ConnectionString = mtConnectionString;
                    mDbConnection.Open();
                    if (IsDbTransactionActive)
                    {
                        mDbTransaction = mDbConnection.BeginTransaction();
                    }
                }

                if (mDbCommand == null)
                {
                    mDbCommand = mDbConnection.CreateCommand();
                }
                else
                {
                    // SQLite keeps its command object and clears it with Reset. Every other
                    // provider gets a brand new command from the connection.
                    if (GetType() == typeof(cRecordsetSQLite))
                    {
                        ((System.Data.SQLite.SQLiteCommand)mDbCommand).Reset();
                    }
                    else
                    {
                        mDbCommand.Dispose();
                        mDbCommand = mDbConnection.CreateCommand();
                    }
                }

                // Needed even when no transaction is open. A command on a connection that has a
                // pending transaction must carry that transaction, and a freshly created command
                // would not.
                mDbCommand.Transaction = mDbTransaction;

                return true;

            }
            catch (Exception ex)
            {
                ObroTec.Log?.WriteError("exception occured: " + ex.ToString());
                if (mDbConnection != null)
                {
                    mDbConnection.Close();
                    mDbConnection.Dispose();
                }
                if (mDbCommand != null)
                {
                    mDbCommand.Dispose();
                    // Only the SQLite path clears the reference. This makes the next call create a
                    // new command instead of calling Reset on a disposed one.
                    if (this.GetType() == typeof(cRecordsetSQLite))
                    {
                        mDbCommand = null;
                    }
                }
                throw;
            }
        }

        #region GetConnection

        /// <summary>
        /// Despite its name, this opens nothing. It only resolves the command timeout, and only
        /// while miCommandTimeOut is zero or negative, so a value set earlier is kept. If TryParse
        /// fails (for example the setting is "abc"), TryParse leaves 0 and the fallback sets 300.
        /// </summary>
        public void mGetConnection()
        {
            if (miCommandTimeOut <= 0 && !int.TryParse(cRecordset.GetSetting("CommandTimeout", "300"), out miCommandTimeOut))
            {
                miCommandTimeOut = 300;
            }
        }

        #endregion
        #region ActionCreateTable helpers

        /// <summary>
        /// Formats a value as an SQL literal based on the schema column's type. Empty or null gives
        /// " NULL ". A string column gives quotes with embedded quotes doubled, so O'Brien becomes
        /// " 'O''Brien' ". A numeric column passes the text through after checking it, so "12.5"
        /// becomes " 12.5 ". Any other column type, such as Boolean or DateTime, throws. The
        /// surrounding spaces let callers concatenate without adding separators.
        /// </summary>
        public string GetSQLStatementValue(DataTable pDt, string pColumnName, string value)
        {
            if (string.IsNullOrEmpty(value))
            {
                return " NULL ";
            }
            else
            {
                if (this.IsStringColumn(pDt, pColumnName))
                {
                    return " '" + value.Replace("'", "''") + "' ";
                }
                else if (this.IsNumericColumn(pDt, pColumnName))
                {
                    // Only text that parses as an invariant-culture number is put into the SQL
                    // unquoted. For example "1,5" or "5; x" is rejected here, while "1e3" and
                    // "-2.5" pass.
                    if (!IsSQLNumericLiteral(value))
                    {
                        throw new Exception("DB Connector expects a numeric value! Error occures by column name [" + pColumnName + "]");
                    }
                    return " " + value + " ";
                }
                else
                {
                    throw new Exception("DB Connector supports only <string> and <numeric> column type by SQL statement! Error occures by column name [" + pColumnName + "]");
                }
            }
        }

        /// <summary>
        /// Uses NumberStyles.Float with the invariant culture. This allows a sign, a '.' decimal
        /// point, an exponent and surrounding whitespace, but no thousands separators and no
        /// culture-specific decimal comma.
        /// </summary>
        private static bool IsSQLNumericLiteral(string value)
        {
            double lNumber;
            return double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out lNumber);
        }

        #endregion
        #region Generate part of WHERE by SQL SELECT

        /// <summary>
        /// Returns the connective placed before a WHERE condition. It is read from the field's
        /// SQLWhereOperators attribute, parsed case-insensitively, so "ornot" yields " OR NOT ". It
        /// falls back to " AND " when there is no attribute or it is empty. An unparsable attribute
        /// text throws.
        /// </summary>
        public string GetSQLWhereOperator(CField pColumn)
        {
            var columnName = pColumn.Name;
            var connectionOperator = SQLWhereOperators.And;
            if (pColumn.Attributes != null)
            {
                string connectionOperatorStr = pColumn.Attributes.getItemByName2(XmlFieldWhereAttributes.SQLWhereOperators.ToString());
                if (!string.IsNullOrEmpty(connectionOperatorStr))
                {
                    if (!Enum.TryParse(connectionOperatorStr, true, out connectionOperator))
                    {
                        throw new Exception("DB Connector cannot recognize WHERE operator [" + connectionOperatorStr + @"]! Error occures by column name [" + columnName + "]");
                    }
                }
            }

            switch (connectionOperator)
            {
                case SQLWhereOperators.And:
                    return " AND ";
                case SQLWhereOperators.Or:
                    return " OR ";
                case SQLWhereOperators.AndNot:
                    return " AND NOT ";
                case SQLWhereOperators.OrNot:
                    return " OR NOT ";
                default:
                    return " AND ";
            }
        }

        /// <summary>
        /// Builds the comparison part that follows a column name in a WHERE clause. First it
        /// gathers the field's value(s): a null or empty string becomes a single empty entry, any
        /// other string a single entry, and any other value is read as a CFieldCollection of
        /// sub-values, used by Between and In. Then it applies the SQLWhereComparisonOperators
        /// attribute, defaulting to EqualsTo. For example, "U%" with Like on a string column yields
        /// " LIKE  'U%' ".
        /// </summary>
        public string GetSQLWhereConditionValue(DataTable pDt, CField pColumn)
        {
            string columnName = pColumn.Name;
            List<string> columnValues = null;
            SQLWhereComparisonOperators comparisonOperator = SQLWhereComparisonOperators.EqualsTo;

            #region assign column value

            try
            {
                if (pColumn.Value == null)
                {
                    columnValues = new List<string>(1);
                    columnValues.Add(string.Empty);         // null condition
                }
                else if (pColumn.Value.GetType() == typeof(string))
                {
                    if (string.IsNullOrEmpty(pColumn.StringValue))      // it's empty string
                    {
                        columnValues = new List<string>(1);
                        columnValues.Add(string.Empty);         // null condition
                    }
                    else
                    {
                        columnValues = new List<string>(1);
                        columnValues.Add(pColumn.StringValue);          // could used just one string value
                    }
                }
                else
                {
                    columnValues = new List<string>();
                    // A non-string value is cast to CFieldCollection. A value of any other type
                    // fails the cast and is logged and rethrown by the catch below.
                    foreach (CField subValue in (CFieldCollection)pColumn.Value)
                    {
                        columnValues.Add(subValue.StringValue);
                    }
                }
            }
            catch
            {
                ObroTec.Log.WriteError("DB Connector cannot recognize column value! Error occures by column name [" + columnName + "]");
                ObroTec.Log.WriteInfo("pColumn.Value.GetType().FullName=" + pColumn.Value.GetType().FullName);
                throw;
            }

            #endregion

            #region set Comparison Operator
            {
                if (pColumn.Attributes != null)
                {
                    string comparisonOperatorStr = pColumn.Attributes.getItemByName2(XmlFieldWhereAttributes.SQLWhereComparisonOperators.ToString());
                    if (!string.IsNullOrEmpty(comparisonOperatorStr))
                    {
                        if (!Enum.TryParse(comparisonOperatorStr, true, out comparisonOperator))
                        {
                            throw new Exception("DB Connector cannot recognize comparison operator [" + comparisonOperatorStr + @"]! Error occures by column name [" + columnName + "]");
                        }
                    }
                }
            }
            #endregion

            #region Special use case
            // A single empty entry means the field asks for a null test. EqualsTo,
            // GreaterThanOrEqual and LessThanOrEqual become " IS NULL". Every other operator,
            // including GreaterThan and NotEqual, becomes " IS NOT NULL".
            if (columnValues.Count <= 1 && string.IsNullOrEmpty(columnValues[0]))
            {
                switch (comparisonOperator)
                {
                    case SQLWhereComparisonOperators.EqualsTo:
                    case SQLWhereComparisonOperators.GreaterThanOrEqual:
                    case SQLWhereComparisonOperators.LessThanOrEqual:
                        return " IS NULL";
                    default:
                        return " IS NOT NULL";
                }
            }
            #endregion

            #region switch comparison Operator to give right result
            {
                string result;
                switch (comparisonOperator)
                {
                    case SQLWhereComparisonOperators.EqualsTo:
                        result = " = " + GetSQLWhereValue(pDt, columnName, columnValues[0]);
                        break;
                    case SQLWhereComparisonOperators.GreaterThan:
                        result = " > " + GetSQLWhereValue(pDt, columnName, columnValues[0]);
                        break;
                    case SQLWhereComparisonOperators.GreaterThanOrEqual:
                        result = " >= " + GetSQLWhereValue(pDt, columnName, columnValues[0]);
                        break;
                    case SQLWhereComparisonOperators.LessThan:
                        result = " < " + GetSQLWhereValue(pDt, columnName, columnValues[0]);
                        break;
                    case SQLWhereComparisonOperators.LessThanOrEqual:
                        result = " <= " + GetSQLWhereValue(pDt, columnName, columnValues[0]);
                        break;
                    case SQLWhereComparisonOperators.NotEqual:
                        result = " <> " + GetSQLWhereValue(pDt, columnName, columnValues[0]);
                        break;
                    case SQLWhereComparisonOperators.Like:
                        result = " LIKE " + GetSQLWhereValue(pDt, columnName, columnValues[0]);
                        break;
                    // Between uses exactly the first two sub-values. For sub-values 10 and 20 on a
                    // numeric column it yields " BETWEEN  10  AND  20 ".
                    case SQLWhereComparisonOperators.Between:
                        result = " BETWEEN ";
                        result += GetSQLWhereValue(pDt, columnName, columnValues[0]);
                        result += " AND ";
                        result += GetSQLWhereValue(pDt, columnName, columnValues[1]);
                        break;
                    // In joins every sub-value, each formatted by GetSQLWhereValue. For example,
                    // values 1 and 3 on a numeric column give " IN ( 1 ,  3 )".
                    case SQLWhereComparisonOperators.In:
                        result = " IN (";
                        bool first = true;
                        foreach (string columnValue in columnValues)
                        {
                            if (!first)
                            {
                                result += ", ";
                            }
                            result += GetSQLWhereValue(pDt, columnName, columnValue);
                            first = false;
                        }
                        result += ")";
                        break;
                    default:
                        result = " = " + GetSQLWhereValue(pDt, columnName, columnValues[0]);
                        break;
                }

                return result;
            }
            #endregion
        }

        /// <summary>
        /// WHERE counterpart of GetSQLStatementValue. It never emits NULL: strings are quoted with
        /// doubled single quotes, and numeric text is checked and inserted unquoted. Any other
        /// column type throws.
        /// </summary>
        private string GetSQLWhereValue(DataTable pDt, string pColumnName, string value)
        {
            if (this.IsStringColumn(pDt, pColumnName))
            {
                return " '" + value.Replace("'", "''") + "' ";
            }
            else if (this.IsNumericColumn(pDt, pColumnName))
            {
                if (!string.IsNullOrEmpty(value) && !IsSQLNumericLiteral(value))
                {
                    throw new Exception("DB Connector expects a numeric value! Error occures by column name [" + pColumnName + "]");
                }
                return " " + value + " ";
            }
            else
            {
                throw new Exception("DB Connector supports only <string> and <numeric> column type by SQL statement! Error occures by column name [" + pColumnName + "]");
            }
        }

        #endregion                        
        #region Generate part of FROM by SQL SELECT
        /// <summary>
        /// Hooks for providers that need quoted or qualified identifiers. The default returns the
        /// name unchanged, and every generated FROM, SET and WHERE part goes through them.
        /// </summary>
        public virtual string GetSQLFormatTableName(string strTableName)
        {
            return strTableName;
        }
        #endregion
        #region Generate part of ColumnName by SQL SELECT
        public virtual string GetSQLFormatColumnName(string strColumnName)
        {
            return strColumnName;
        }
        #endregion

        /// <summary>
        /// Commit and rollback act only when CreateOrReopenClosedConnection has started a
        /// transaction. Without one, both calls do nothing.
        /// </summary>
        public virtual void DoDbTransactionCommit()
        {          
            if (mDbTransaction != null)
            {
                mDbTransaction.Commit();
                ObroTec.Log?.WriteDebug("COMMITED");
            }
        }

        public virtual void DoDbTransactionRollback()
        {
            if (mDbTransaction != null)
            {
                ObroTec.Log?.WriteWarning("ROLLBACK");
                mDbTransaction.Rollback();
                ObroTec.Log?.WriteDebug("Rollback done.");
            }
        }
        #endregion
        #region InitChecks

        /// <summary>
        /// Validates a CREATE TABLE request: it needs a table name and at least one field
        /// collection. Following the error policy, a failure throws when IsDbTransactionActive and
        /// otherwise logs and returns false. More than one field collection only logs a warning
        /// that just the first one is used.
        /// </summary>
        protected virtual bool InitialCheckActionCreateTable(ITable lTable)
        {
            if (string.IsNullOrEmpty(lTable.Name))
            {
                string errorMessage = "It's not defined Table name for CREATE TABLE Statement!! More info in log file.";
                ObroTec.Log?.WriteError(errorMessage + ObroTec.NewLineInLog + @"Input value ColumnsValues Collection: " + lTable.FieldCollectionTable?.toXMLString());
                if (IsDbTransactionActive)
                {
                    throw new Exception(errorMessage);
                }
                else
                {
                    return false;
                }
            }
            if (lTable.FieldCollectionTable == null || lTable.FieldCollectionTable.Count == 0)
            {
                string errorMessage = @"XPLM Table doesn't contain FieldCollection. CreateTable Action will be aborted for this table '" + lTable.Name + @"'.";
                if (IsDbTransactionActive)
                {
                    throw new Exception(errorMessage);
                }
                else
                {
                    ObroTec.Log?.WriteError(errorMessage);
                    return false;
                }
            }
            else
            {
                if (lTable.FieldCollectionTable.Count > 1)
                {
                    string warningMessage = @"XPLM Table  '" + lTable.Name + @"' contains " + lTable.FieldCollectionTable.Count + @" FieldCollections! It make sense to create only one Table with the name '" + lTable.Name + @"'; from this reason will be used only first FieldCollection.";
                    ObroTec.Log?.WriteWarning(warningMessage);
                }
            }

            return true;
        }

        /// <summary>
        /// Precondition check for an INSERT: a table name and at least one column are required. A
        /// failure throws under an active transaction, otherwise it is logged and the method
        /// returns false.
        /// </summary>
        protected virtual bool InitialCheckActionCreate(string lTableName, IFieldCollection loFieldColl)
        {
            if (string.IsNullOrEmpty(lTableName))
            {
                string errorMessage = "It's not defined Table for UPDATE Statement!! More info in log file.";
                ObroTec.Log?.WriteError(errorMessage + ObroTec.NewLineInLog
                    + @"Input value ColumnsValues Collection: " + loFieldColl?.toXMLString());
                if (IsDbTransactionActive)
                {
                    throw new Exception(errorMessage);
                }
                else
                {
                    return false;
                }
            }
            if (loFieldColl == null || loFieldColl.Count < 1)
            {
                string errorMessage = @"There are not defined Columns for INSERT Table '" + lTableName + @"'!";
                if (IsDbTransactionActive)
                {
                    throw new Exception(errorMessage);
                }
                else
                {
                    ObroTec.Log?.WriteError(errorMessage);
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Precondition check for an UPDATE: it needs a table name, at least one SET column and a
        /// non-empty WHERE condition, so a statement can never update every row. loFieldColl must
        /// not be null here, because its Count is read without a null check.
        /// </summary>
        protected virtual bool InitialCheckActionUpdate(string lTableName, IFieldCollection loFieldColl, string lWhereCondition)
        {
            if (string.IsNullOrEmpty(lTableName))
            {
                string errorMessage = "It's not defined Table for UPDATE Statement!! More info in log file.";
                ObroTec.Log?.WriteError(errorMessage + ObroTec.NewLineInLog +
                    @"WHERE condition: " + lWhereCondition + ObroTec.NewLineInLog +
                    @"Input value ColumnsValues Collection: " + loFieldColl?.toXMLString());
                if (IsDbTransactionActive)
                {
                    throw new Exception(errorMessage);
                }
                else
                {
                    return false;
                }
            }
            if (loFieldColl.Count < 1)
            {
                string errorMessage = @"There are not defined Columns for UPDATE Table '" + lTableName + @"'! More info in log file.";
                ObroTec.Log?.WriteError(errorMessage + ObroTec.NewLineInLog + @"WHERE condition: " + lWhereCondition);
                if (IsDbTransactionActive)
                {
                    throw new Exception(errorMessage);
                }
                else
                {
                    return false;
                }
            }
            if (string.IsNullOrEmpty(lWhereCondition))
            {
                string errorMessage = @"SQL Update Command for the Table '" + lTableName + @"' without WHERE condition is not allowed! More info in log file.";
                ObroTec.Log?.WriteError(errorMessage + ObroTec.NewLineInLog +
                    @"Input value ColumnsValues Collection: " + loFieldColl?.toXMLString());
                if (IsDbTransactionActive)
                {
                    throw new Exception(errorMessage);
                }
                else
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Precondition check for a DELETE. An empty WHERE condition is refused, so a DELETE
        /// against every row in the table cannot be produced here.
        /// </summary>
        protected virtual bool InitialCheckActionDelete(string lTableName, string lWhereCondition)
        {
            if (string.IsNullOrEmpty(lTableName))
            {
                string errorMessage = "It's not defined Table for DELETE Statement!! More info in log file.";
                ObroTec.Log?.WriteError(errorMessage + ObroTec.NewLineInLog +
                    @"WHERE condition: " + lWhereCondition);
                if (IsDbTransactionActive)
                {
                    throw new Exception(errorMessage);
                }
                else
                {
                    return false;
                }
            }
            if (string.IsNullOrEmpty(lWhereCondition))
            {
                string errorMessage = @"SQL DELETE Command for the Table '" + lTableName + @"' without WHERE condition is not allowed! Use separate transaction TRUNCATE Table.";
                if (IsDbTransactionActive)
                {
                    throw new Exception(errorMessage);
                }
                else
                {
                    ObroTec.Log?.WriteError(errorMessage);
                    return false;
                }
            }

            return true;
        }
        #endregion
        #region CommonDatabase action

        #region DataSetAction

        /// <summary>
        /// Loads the whole result of ptSQL into a new mDataSet through a provider adapter. The
        /// cursor is reset and the SQL is logged in the executed-commands list. The adapter is
        /// disposed right after Fill, while mDbCommandBuilder stays referenced. Errors are not
        /// rethrown: the connection is closed and disposed, and the method returns false.
        /// </summary>
        public virtual bool Open(string ptSQL)
        {
            bool functionReturnValue = false;

            try
            {
                ObroTec.Log?.Enter("Open");

                this.CreateOrReopenClosedConnection();

                // close an open reader
                if (mDataReader != null)
                {
                    // A data reader that is still open would block other commands on the same
                    // connection, so it is closed before the adapter runs.
                    mDataReader.Close();
                }

                mlRowCounter = 0;
                mbEOF = false;

                mDbDataAdapter = CreateDbDataAdapter(ptSQL, mDbConnection);

                this.AddExecutedSQLCommand(ptSQL);

                // Treibergenerator
                mDbCommandBuilder = CreateDBCommandBuilder(mDbDataAdapter);

                mDbDataAdapter.SelectCommand.CommandTimeout = miCommandTimeOut;
                mDataSet = new DataSet();
                mDbDataAdapter.Fill(mDataSet);

                ((System.Data.Common.DbDataAdapter)mDbDataAdapter).Dispose();

                ObroTec.Log?.WriteDebug("SQL: " + ptSQL);

                functionReturnValue = true;
            }
            catch (Exception ex)
            {
                ObroTec.Log?.WriteError("Error occured: " + ex.ToString());
                mDbConnection.Close();
                mDbConnection.Dispose();
                functionReturnValue = false;
            }
            finally
            {
                ObroTec.Log?.Leave();
            }

            return functionReturnValue;
        }

        /// <summary>
        /// Gives the caller the same DataSet instance that Open filled, or null before any
        /// successful Open.
        /// </summary>
        public virtual void GetDataSet(ref DataSet pdsCurrentDataSet)
        {
            pdsCurrentDataSet = mDataSet;
        }
        #endregion
        #region direct SQLCommands

        #region Execute

        /// <summary>
        /// Runs ptSQL and returns the first column of the first row as text. A null result becomes
        /// "". The SQL is logged before execution, and errors are logged and rethrown.
        /// </summary>
        public virtual string ExecuteScalar(string ptSQL)
        {
            string strReturnValue = null;

            ObroTec.Log?.Enter("ExecuteScalar  direct SQL");

            this.CreateOrReopenClosedConnection();

            try
            {
                ObroTec.Log?.WriteDebug("SQL: " + ptSQL);

                mDbCommand.CommandText = ptSQL;
                this.AddExecutedSQLCommand(ptSQL);

                strReturnValue = mDbCommand.ExecuteScalar()?.ToString() ?? "";

                ObroTec.Log?.WriteDebug("Result : " + strReturnValue);

                return strReturnValue;
            }
            catch (Exception ex)
            {
                ObroTec.Log?.WriteError("Exception occured: " + ex.Message);
                throw;
            }
            finally
            {
                ObroTec.Log?.Leave();
            }
        }

        public virtual int ExecuteNonQuery(string ptSQL)
        {
            ObroTec.Log?.Enter("ExecuteNonQuery Input direct SQL");

            this.CreateOrReopenClosedConnection();

            try
            {
                ObroTec.Log?.WriteDebug("SQL: " + ptSQL);

                mDbCommand.CommandText = ptSQL;
                this.AddExecutedSQLCommand(ptSQL);

                return mDbCommand.ExecuteNonQuery();

            }
            catch (Exception ex)
            {
                ObroTec.Log?.WriteError("Exception occured: " + ex.Message);
                throw;
            }
            finally
            {
                ObroTec.Log?.Leave();
            }
        }

        /// <summary>
        /// Adds each IDbDataParameter from the list to the fresh command before execution. Output
        /// and return values are written by the provider into those same parameter objects, so
        /// after the call the caller reads them from the list it passed in.
        /// </summary>
        public virtual int ExecuteNonQuery(string ptSQL, ref List<object> pOutputParamList)
        {
            ObroTec.Log?.Enter("ExecuteNonQuery with output paramaters");

            this.CreateOrReopenClosedConnection();

            try
            {
                ObroTec.Log?.WriteDebug("SQL: " + ptSQL);

                mDbCommand.CommandText = ptSQL;
                this.AddExecutedSQLCommand(ptSQL);

                foreach (IDbDataParameter lPar in pOutputParamList)
                {
                    mDbCommand.Parameters.Add(lPar);
                    ObroTec.Log?.WriteDebug("Added output Param into SQL Command; Name = " + lPar.ParameterName);
                }

                return mDbCommand.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                ObroTec.Log?.WriteError("Exception occured: " + ex.Message);
                throw;
            }
            finally
            {
                ObroTec.Log?.Leave();
            }
        }

        #endregion
        #endregion

        #region Connection and Access Manipulation
        public virtual bool Close()
        {
            string lostrFehlerText = "";
            return Close(ref lostrFehlerText);
        }

        /// <summary>
        /// Releases the adapter, transaction and connection. Disposing a transaction that was never
        /// committed ends it without committing. mDbConnection keeps its reference but is closed,
        /// so the next CreateOrReopenClosedConnection opens a new connection. If releasing fails,
        /// the connection is disposed, set to null and the connection string cleared, and the
        /// method returns false. ptFehlerText is never written here.
        /// </summary>
        public virtual bool Close(ref string ptFehlerText)
        {
            try
            {
                if (mDbDataAdapter != null)
                {
                    ((System.Data.Common.DbDataAdapter)mDbDataAdapter).Dispose();
                    mDbDataAdapter = null;
                }
                if (mDbConnection != null)
                {
                    mDbTransaction?.Dispose();      // ends a transaction left open (READ), else the connection keeps its lock
                    mDbConnection.Close();
                    mDbConnection.Dispose();
                }
                if (mDbCommand != null && !string.IsNullOrEmpty(mDbCommand.CommandText))
                {
                    ObroTec.Log?.WriteDebug("SQL = " + mDbCommand.CommandText);
                }

                return true;
            }
            catch (Exception ex)
            {
                ObroTec.Log?.WriteError("Exception occured: " + ex.ToString());
                try
                {
                    if (mDbConnection != null)
                    {
                        mDbConnection.Close();
                        mDbConnection.Dispose();
                        mDbConnection = null;
                        mtConnectionString = "";
                    }

                    return false;
                }
                catch (Exception ex1)
                {
                    ObroTec.Log?.WriteError("Exception occured in catch block: " + ex1.ToString());
                    return false;
                }
            }
        }
        #endregion
        #region GettingDataFromDataStructure

        /// <summary>
        /// Forward-only read. It copies the row at mlRowCounter into mRow and advances. With 3
        /// rows, three calls return rows 0, 1 and 2, leaving the counter at 3. The fourth call sets
        /// Eof and returns false.
        /// </summary>
        public virtual bool Read()
        {
            if (mlRowCounter <= mDataTableReadOnly.Rows.Count - 1)
            {
                mRow = mDataTableReadOnly.Rows[mlRowCounter];
                mlRowCounter = mlRowCounter + 1;
                return true;
            }
            else
            {
                mbEOF = true;
                return false;
            }
        }

        public virtual DataRow Row
        {
            get { return mRow; }
        }
        #endregion
        #region Properties

        public virtual long Recordcount
        {
            get { return mDataTableReadOnly.Rows.Count; }
        }


        /// <summary>
        /// Setting the connection string also resolves the command timeout. It does not reopen an
        /// already open connection.
        /// </summary>
        public virtual string ConnectionString
        {
            get { return mtConnectionString; }
            set
            {
                mtConnectionString = value;
                mGetConnection();
            }
        }

        public virtual IFieldCollection GetExecutedSQLCommands()
        {
            return mExecutedCommands;
        }

        /// <summary>
        /// Log of every SQL text passed to AddExecutedSQLCommand by Open, the Execute methods,
        /// ActionRead and ActionRAWSQL. Each text is stored as a field named "sql command".
        /// </summary>
        protected IFieldCollection mExecutedCommands = new CFieldCollectionClass();

        public virtual IFieldCollection AddExecutedSQLCommand(string pSQLCommand)
        {
            mExecutedCommands.AddField("sql command", pSQLCommand);
            return GetExecutedSQLCommands();
        }

        /// <summary>
        /// Returns the connection string with password values hidden so it can be logged. The
        /// pattern matches PWD or PASSWORD keys case-insensitively at the start or after a ';' and
        /// replaces the value up to the next ';'. For example, "Server=a;Password=xyz;Db=b" becomes
        /// "Server=a;Password=**********;Db=b".
        /// </summary>
        public virtual string ConnectionStringMasked
        {
            get
            {
                if (!string.IsNullOrEmpty(mtConnectionString))
                {
                    return Regex.Replace(mtConnectionString, @"(?i)(^|;)(\s*(?:PWD|PASSWORD)\s*=)[^;]*", "$1$2**********");
                }
                return "";
            }
        }
        #endregion
        #region RecordsetProperties

        public virtual long AbsolutePosition
        {
            get { return mlRowCounter - 1; }
        }

        public virtual bool Eof
        {
            get { return mbEOF; }
        }

        /// <summary>
        /// Sets Eof when mlRowCounter is past the last row, otherwise loads that row into mRow. It
        /// advances the counter in both cases.
        /// </summary>
        public virtual void MoveNext()
        {
            mbEOF = mlRowCounter > mDataTableReadOnly.Rows.Count - 1;
            if (!mbEOF)
            {
                mRow = mDataTableReadOnly.Rows[mlRowCounter];
            }

            mlRowCounter = mlRowCounter + 1;
        }

        /// <summary>
        /// Classifies a schema column by its .NET type code: all integer types, Single, Double and
        /// Decimal count as numeric. A column missing from pDt throws rather than returning false.
        /// GetSQLStatementValue and GetSQLWhereValue use this to decide whether to leave a value
        /// unquoted.
        /// </summary>
        public virtual bool IsNumericColumn(DataTable pDt, string pColumnName)
        {
            DataColumn lColumn = pDt.Columns[pColumnName];
            if (lColumn == null)
            {
                throw new Exception("Exception occured in IsNumericColumn('" + pColumnName + "'). Column doesn't exists!");
            }
            else
            {
                TypeCode type = Type.GetTypeCode(lColumn.DataType);
                switch (type)
                {
                    case TypeCode.Byte:
                    case TypeCode.Decimal:
                    case TypeCode.Double:
                    case TypeCode.Int16:
                    case TypeCode.Int32:
                    case TypeCode.Int64:
                    case TypeCode.SByte:
                    case TypeCode.Single:
                    case TypeCode.UInt16:
                    case TypeCode.UInt32:
                    case TypeCode.UInt64:
                        return true;
                    default:
                        return false;

                }
            }
        }

        /// <summary>
        /// Char and String columns count as strings and get quoted literals. As with the other
        /// classifiers, a missing column throws.
        /// </summary>
        public virtual bool IsStringColumn(DataTable pDt, string pColumnName)
        {
            DataColumn lColumn = pDt.Columns[pColumnName];
            if (lColumn == null)
            {
                throw new Exception("Exception occured in IsStringColumn('" + pColumnName + "'). Column doesn't exists!");
            }
            else
            {
                TypeCode type = Type.GetTypeCode(lColumn.DataType);
                switch (type)
                {
                    case TypeCode.Char:
                    case TypeCode.String:
                        return true;
                    default:
                        return false;

                }
            }
        }

        public virtual bool IsBooleanColumn(DataTable pDt, string pColumnName)
        {
            DataColumn lColumn = pDt.Columns[pColumnName];
            if (lColumn == null)
            {
                throw new Exception("Exception occured in IsBooleanColumn('" + pColumnName + "'). Column doesn't exists!");
            }
            else
            {
                TypeCode type = Type.GetTypeCode(lColumn.DataType);
                if (type == TypeCode.Boolean)
                {
                    return true;
                }
                else
                {
                    return false;
                }

            }
        }

        public virtual bool IsDateColumn(DataTable pDt, string pColumnName)
        {
            DataColumn lColumn = pDt.Columns[pColumnName];
            if (lColumn == null)
            {
                throw new Exception("Exception occured in IsDateColumn('" + pColumnName + "'). Column doesn't exists!");
            }
            else
            {
                TypeCode type = Type.GetTypeCode(lColumn.DataType);
                if (type == TypeCode.DateTime)
                {
                    return true;
                }
                else
                {
                    return false;
                }

            }
        }

        /// <summary>
        /// Returns one field with an empty value for each autoincrement column of pDt. ActionCreate
        /// clones this as the collection the provider fills with generated values.
        /// </summary>
        public virtual IFieldCollection GetAutoincrementalColumns(DataTable pDt)
        {
            IFieldCollection lCollect = new CFieldCollectionClass();
            foreach (DataColumn lColumn in pDt.Columns)
            {
                if (IsAutoincrementalColumn(pDt, lColumn.ColumnName))
                {
                    lCollect.AddField(lColumn.ColumnName, string.Empty);
                    ObroTec.Log?.WriteDebug("Autoincremental Column: " + lColumn.ColumnName + ".");
                }
            }

            return lCollect;
        }

        /// <summary>
        /// Relies on the schema having been read with MissingSchemaAction.AddWithKey in
        /// GetDBSchema. Without that, AutoIncrement and PrimaryKey would not be filled from the
        /// database.
        /// </summary>
        public virtual bool IsAutoincrementalColumn(DataTable pDt, string pColumnName)
        {            
            DataColumn lColumn = pDt.Columns[pColumnName];
            if (lColumn == null)
            {
                throw new Exception("Exception occured in IsAutoincrementalColumn('" + pColumnName + "'). Column doesn't exists!");
            }
            else
            {
                return lColumn.AutoIncrement;
            }
        }

        public virtual bool IsPrimaryKeyColumn(DataTable pDt, string pColumnName)
        {
            DataColumn lColumn = pDt.Columns[pColumnName];
            if (lColumn == null)
            {
                throw new Exception("Exception occured in IsPrimaryKeyColumn('" + pColumnName + "'). Column doesn't exists!");
            }
            else
            {
                return pDt.PrimaryKey.Contains(lColumn);
            }
        }
        #endregion
        #region Recordset-Instanz

        /// <summary>
        /// Puts the cursor on the first row and loads it into mRow without advancing mlRowCounter.
        /// On an empty table it only sets Eof.
        /// </summary>
        public virtual void MoveFirst()
        {
            mlRowCounter = 0;
            mbEOF = mlRowCounter > mDataTableReadOnly.Rows.Count - 1;
            if (!mbEOF)
            {
                mRow = mDataTableReadOnly.Rows[mlRowCounter];
            }
        }

        public virtual void MoveLast()
        {
            mlRowCounter = mDataTableReadOnly.Rows.Count - 1;


            mbEOF = mlRowCounter > mDataTableReadOnly.Rows.Count - 1;
            if (!mbEOF)
            {
                mRow = mDataTableReadOnly.Rows[mlRowCounter];
            }
        }

        /// <summary>
        /// Steps the counter back one, and loads that row only while the counter is still zero or
        /// more.
        /// </summary>
        public virtual void MovePrevious()
        {
            mlRowCounter = mlRowCounter - 1;


            mbEOF = mlRowCounter > mDataTableReadOnly.Rows.Count - 1;
            if (!mbEOF) if (mlRowCounter >= 0)
                {
                    mRow = mDataTableReadOnly.Rows[mlRowCounter];
                }
        }

        /// <summary>
        /// Reads a table's column layout without fetching data. It runs "select * from
        /// &lt;table&gt; where 1=0", which returns no rows. FillSchema with AddWithKey then fills
        /// in column types, primary key and autoincrement flags for the first returned table. The
        /// column list is logged, for example "[Id/Int32], [Name/String]". The temporary adapter is
        /// always disposed, and errors propagate to the caller.
        /// </summary>
        public virtual void GetDBSchema(ref DataTable pDt, string ptTabellenName)
        {
            ObroTec.Log?.WriteDebug("GetDBSchema BEGIN");

            IDataAdapter lDbDataAdapter = null;
            pDt = new DataTable(ptTabellenName);

            DataSet lDataSet = new DataSet(ptTabellenName);
            String lSqlSelectAllNoRows = null;
            string lSchemaColumns = null;

            try
            {
                this.CreateOrReopenClosedConnection();      // if not exists db connection

                // Ohne einen selektierten PK kann der DataAdapter nicht arbeiten!  ==>  select * ...
                lSqlSelectAllNoRows = "select * from " + this.GetSQLFormatTableName(ptTabellenName) + " where 1=0";

                lDbDataAdapter = CreateDbDataAdapter(lSqlSelectAllNoRows, mDbConnection);
                lDbDataAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey;
                pDt = lDbDataAdapter.FillSchema(lDataSet, SchemaType.Mapped)[0];
                foreach (DataColumn lColumn in pDt.Columns)
                {
                    if (!string.IsNullOrEmpty(lSchemaColumns))
                    {
                        lSchemaColumns = lSchemaColumns + ", ";
                    }
                    lSchemaColumns = lSchemaColumns + "[" + lColumn.ColumnName + "/" + lColumn.DataType.Name + "]";
                }

                ObroTec.Log?.WriteDebug("Schema of Table [" + this.GetSQLFormatTableName(ptTabellenName) + "] is: " + lSchemaColumns);
            }
            catch
            {
                throw;
            }
            finally
            {
                if (lDbDataAdapter != null)
                {
                    ((System.Data.Common.DbDataAdapter)lDbDataAdapter).Dispose();
                    lDbDataAdapter = null;
                }
            }
        }        

        /// <summary>
        /// Cancels any running command before disposing it. Then it releases the builder, adapter
        /// and connection.
        /// </summary>
        public virtual void Dispose()
        {
            if (mDbCommandBuilder != null)
            {
                mDbCommandBuilder.Dispose();
            }
            if (mDbDataAdapter != null)
            {
                ((System.Data.Common.DbDataAdapter)mDbDataAdapter).Dispose();
            }
            if (mDbCommand != null)
            {
                mDbCommand.Cancel();
                mDbCommand.Dispose();
            }
            if (mDbConnection != null)
            {
                mDbConnection.Dispose();
            }
        }

        /// <summary>
        /// Recognizes a database error at the top level or up to two levels of InnerException. For
        /// example, an InvalidOperationException wrapping an exception that wraps a DbException
        /// returns true. A DbException nested three levels deep does not.
        /// </summary>
        public virtual bool IsDBException(ref Exception ex)
        {
            if (ex is DbException)
            {
                return true;
            }
            else
            {
                if (ex.InnerException != null)
                {
                    if (ex.InnerException is DbException)
                    {
                        return true;
                    }
                    else if (ex.InnerException.InnerException != null)
                    {
                        if (ex.InnerException.InnerException is DbException)
                        {
                            return true;
                        }
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Returns -2 when there is no connection object and -1 when the connection is not open.
        /// Otherwise it returns the last stored mlSID, which a subclass may have set.
        /// </summary>
        public virtual long GetSID()
        {
            if (mDbConnection == null)
            {
                mlSID = -2;     // no connection object  
            }
            else if (mDbConnection.State != ConnectionState.Open)
            {
                mlSID = -1;     // closed
            }
            return mlSID;
        }
        #endregion
        #region ActionCreateDatabase
        /// <summary>
        /// The default provider has no CREATE DATABASE support: it logs an error with
        /// PROVIDER_EXCEPTION_PREFIX and returns an empty table collection.
        /// </summary>
        public virtual ITableCollection ActionCreateDatabase()
        {
            CTableCollection xReturn = new CTableCollectionClass();
            try
            {
                ObroTec.Log?.WriteError(@"Provider " + PROVIDER_EXCEPTION_PREFIX + @" doesn't support action CreateDatabase!");
                return xReturn;
            }
            catch (Exception ex)
            {
                if (IsDbTransactionActive)
                {
                    throw;
                }
                else
                {
                    ObroTec.Log?.WriteError("Exception occured: " + ex.ToString());
                    return xReturn;
                }
            }
        }
        #endregion
        #region ActionRead
        /// <summary>
        /// Runs one SELECT for each filter collection of each table and replaces that table's field
        /// collections with the rows found. A table with no filters gets one empty filter, so it is
        /// still read, with the WHERE clause "1=1" matching every row. Every value is stored as
        /// text, so DBNull becomes "". Returns the same collection object it received. The reader
        /// is always closed in finally.
        /// </summary>
        public virtual ITableCollection ActionRead(ITableCollection piXplmTableCollection)
        {
            CFieldCollection lFieldCollection = null;
            DataTable lDtSchema = new DataTable();
            string lTableName = null;
            string lSQL = null;
            
            try
            {
                this.CreateOrReopenClosedConnection();          // if not exists db connection

                if (mDataReader != null)
                {
                    mDataReader.Close();
                }

                foreach (CTable lTable in piXplmTableCollection)
                {
                    lTableName = lTable.Name;
                    ObroTec.Log?.WriteDebug("Action Read for Table: " + lTableName);

                    if (lTable.FieldCollectionTable == null)
                    {
                        lTable.FieldCollectionTable = new CFieldCollectionTableClass();
                        lTable.FieldCollectionTable.Add(new CFieldCollectionClass());
                    }
                    else if (lTable.FieldCollectionTable.Count == 0)
                    {
                        lTable.FieldCollectionTable.Add(new CFieldCollectionClass());
                    }

                    // in PK couldn't exist Column with specific name. will be used "*"
                    GetDBSchema(ref lDtSchema, lTableName);

                    CFieldCollectionTable loColl = new CFieldCollectionTableClass();
                    foreach (CFieldCollection lFieldCollectionSearchFilter in lTable.FieldCollectionTable)
                    { // for exsample: ParQuery and ParSubQuery

                        string SQLPartSelect = "*";
                        string SQLPartFrom = GetSQLFormatTableName(lTableName);
                        // Starting with "1=1" lets each filter field prepend its own connective.
                        // Filters Name LIKE U% and Id IN (1, 3) give "1=1 AND Name LIKE  'U%'  AND
                        // Id IN ( 1 ,  3 )".
                        string SQLPartWhere = "1=1";
                        // Ordering, offset and fetch come from attributes of the filter collection
                        // and may be null. The provider's GenerateSQLSelectCommand decides how to
                        // render them.
                        string SQLPartOrderBy = lFieldCollectionSearchFilter.Attributes?.getItemByName2(XmlFieldCollectionAttributes.SQLOrderByList.ToString());
                        string SQLPartOffset = lFieldCollectionSearchFilter.Attributes?.getItemByName2(XmlFieldCollectionAttributes.SQLOffset.ToString());
                        string SQLPartFetch = lFieldCollectionSearchFilter.Attributes?.getItemByName2(XmlFieldCollectionAttributes.SQLFetch.ToString());

                        foreach (CField xPlmField in lFieldCollectionSearchFilter)
                        {
                            // Example: SQLPartWhere = WHERE WorkPermissions LIKE 'U%' AND Id IN (1, 3)
                            SQLPartWhere += "" +
                                GetSQLWhereOperator(xPlmField) +
                                GetSQLFormatColumnName(xPlmField.Name) +
                                GetSQLWhereConditionValue(lDtSchema, xPlmField) + "";
                        }

                        lSQL = GenerateSQLSelectCommand(SQLPartSelect, SQLPartFrom, SQLPartWhere, SQLPartOrderBy, SQLPartOffset, SQLPartFetch);
                        ObroTec.Log?.WriteDebug("SQL: " + lSQL);

                        mDbCommand.CommandText = lSQL;
                        this.AddExecutedSQLCommand(lSQL);

                        mDataReader = mDbCommand.ExecuteReader();

                        if (HasRowsDataReader(mDataReader))
                        {
                            while (mDataReader.Read())
                            {
                                lFieldCollection = new CFieldCollectionClass();

                                for (int i = 0; i <= mDataReader.FieldCount - 1; i++)
                                {
                                    lFieldCollection.AddField(mDataReader.GetName(i), mDataReader.GetValue(i).ToString());
                                }
                                loColl.Add(lFieldCollection);
                            }
                        }
                        mDataReader.Close();
                    }
                    // Rows from every filter of this table are gathered in loColl. This replaces
                    // the filters, so the input collection now carries results instead of search
                    // criteria.
                    lTable.FieldCollectionTable = loColl;
                }
                return piXplmTableCollection;
            }
            catch
            {
                throw;
            }
            finally
            {
                if (mDataReader != null)
                {
                    mDataReader.Close();
                }
            }
        }

        public abstract string GenerateSQLSelectCommand(string strSQLPartSelect, string strSQLPartFrom, string strSQLPartWhere, string strSQLPartOrderBy, string strSQLPartOffset, string strSQLPartFetch);

        #endregion
        #region ActionCreate
        public abstract ITableCollection ActionCreateTable(ITableCollection piXplmTableCollection);

        /// <summary>
        /// Inserts every field collection of every table. Fields naming autoincrement columns are
        /// removed first. The rest are cloned and their values converted by GetSQLStatementValue,
        /// which also rejects bad numbers and unsupported column types. The provider's ActionCreate
        /// then inserts and fills a clone of the autoincrement columns with the generated values,
        /// which are added back to the input row. Without an active transaction, a table whose
        /// schema fails is skipped and other errors stop the loop but return the input.
        /// </summary>
        public virtual ITableCollection ActionCreate(ITableCollection piXplmTableCollection)
        {
            IFieldCollection loDbAutoincrementalColumns = null;
            string lTableName = null;
            int lOutput = 0;
            IFieldCollection lInsColumnsValue = null;
            DataTable lDt = new DataTable();

            try
            {
                foreach (CTable lTable in piXplmTableCollection)
                {
                    lTableName = lTable.Name;
                    ObroTec.Log?.WriteDebug("Action Create for Table: " + lTableName);

                    try
                    {
                        GetDBSchema(ref lDt, lTableName);
                    }
                    catch (Exception ex)
                    {
                        if (IsDbTransactionActive)
                        {
                            throw;
                        }
                        else
                        {
                            ObroTec.Log?.WriteError(ex.ToString());
                            continue;           // continue with next Table; we cannot create try-catch loop for all tables
                        }
                    }
                    ObroTec.Log?.WriteDebug("Database Schema for the Table [" + lTableName + "] successfully created.");

                    loDbAutoincrementalColumns = GetAutoincrementalColumns(lDt);
                    foreach (IFieldCollection lColumnsValues in lTable.FieldCollectionTable)
                    {
                        foreach (CField xPlmField in lColumnsValues)
                        {
                            if (IsAutoincrementalColumn(lDt, xPlmField.Name))
                            {
                                lColumnsValues.RemoveByName(xPlmField.Name);
                            }
                        }

                        // A fresh clone per row gives the provider an empty slot for each
                        // autoincrement column, so values generated for one row do not carry over
                        // to the next.
                        lInsColumnsValue = loDbAutoincrementalColumns.clone();            // initialize collection; columns and values will be returned from database
                        //insert statement with GetSQLValue-Function

                        IFieldCollection loContent = lColumnsValues.clone();
                        foreach (CField xPlmField in loContent)
                        {
                            // The literal is trimmed, so " 'abc' " is stored as 'abc' and " NULL "
                            // as NULL. The call runs even for bound inserts so the type and number
                            // checks still apply.
                            string lLiteral = this.GetSQLStatementValue(lDt, xPlmField.Name, xPlmField.StringValue).Trim();     // remove whitespace from beginning and from end
                            if (!IsInsertValueBound) xPlmField.Value = lLiteral;
                            else if (string.IsNullOrEmpty(xPlmField.StringValue)) xPlmField.Value = null;     // bound as NULL
                        }
                        if (ActionCreate(lTableName,
                                ref lInsColumnsValue,
                                ref loContent,
                                ref lOutput))
                        {
                            // Adds the generated key values to the caller's row, so the input
                            // collection reports new ids after the insert.
                            lColumnsValues.Add2(lInsColumnsValue);       // copies/adds all columns & values with values from database

                            // lOutput holds the affected-row count reported by the provider.
                            // Anything other than exactly one row is logged as a warning but not
                            // treated as a failure.
                            if (lOutput < 1)
                            {
                                ObroTec.Log?.WriteWarning("No row was affected for this insert statement!");
                            }
                            else if (lOutput != 1)
                            {
                                ObroTec.Log?.WriteWarning("Insert statement was affected for " + lOutput + " rows!");
                            }
                        }
                    }
                }
                return piXplmTableCollection;
            }
            catch (Exception ex)
            {
                if (IsDbTransactionActive)
                {
                    throw;
                }
                else
                {
                    ObroTec.Log?.WriteError("Exception occured: " + ex.Message + ObroTec.NewLineInLog + "StackTrace: " + ex.StackTrace);
                    return piXplmTableCollection;
                }
            }
        }

        /// <summary>
        /// Runs an INSERT text as is and reports the affected-row count. No generated keys are
        /// returned, so autoincrement values are not read back by this overload.
        /// </summary>
        public virtual bool ActionCreate(string ptSQL,
                                    ref int ptOutput,
                                    ref string ptFehlerText)
        {            
            try
            {
                ptOutput = ExecuteNonQuery(ptSQL);   // NO AUTOINCREMENTAL COLUMN!

                return true;
            }
            catch (Exception ex)
            {
                if (IsDbTransactionActive)
                {
                    throw;
                }
                else
                {
                    ptFehlerText = ex.Message + ObroTec.NewLineInLog + "StackTrace: " + ex.StackTrace;
                    ObroTec.Log?.WriteError("Exception occured: " + ptFehlerText);
                    return false;
                }
            }
        }

        public abstract bool ActionCreate(string ptTable, ref IFieldCollection pAutoincrementalKeys, 
                                    ref IFieldCollection pxColumnsValues,
                                    ref int Output);
        #endregion
        #region ActionUpdate
        /// <summary>
        /// Turns each field collection into one UPDATE. Primary-key and autoincrement columns build
        /// the WHERE condition, and all other columns form the SET list. For example, {Id=3,
        /// Name=x} with Id as key gives "UPDATE T SET Name =  'x'  WHERE Id = 3". A row with no key
        /// columns, or with only key columns, is refused; that is logged, or thrown under an active
        /// transaction.
        /// </summary>
        public virtual ITableCollection ActionUpdate(ITableCollection piXplmTableCollection)
        {
            string lTableName = null;
            int lOutput = 0;
            string lWhereCondition = "";
            DataTable lDt = new DataTable();

            try
            {
                foreach (CTable lTable in piXplmTableCollection)
                {
                    lTableName = lTable.Name;
                    ObroTec.Log?.WriteDebug("ActionUpdate for Table: " + lTableName);

                    try
                    {
                        GetDBSchema(ref lDt, lTableName);
                    }
                    catch (Exception ex)
                    {
                        if (IsDbTransactionActive)
                        {
                            throw;
                        }
                        else
                        {
                            ObroTec.Log?.WriteError(ex.ToString());
                            continue;           // continue with next Table; we cannot create try-catch loop for all tables
                        }
                    }
                    ObroTec.Log?.WriteDebug("Database Schema for the Table [" + lTableName + "] successfully created.");

                    foreach (IFieldCollection ltColumnsValues in lTable.FieldCollectionTable)
                    {
                        lWhereCondition = "";
                        IFieldCollection loNewColonneStatement = ltColumnsValues.clone();

                        foreach (CField lUpdValuesColumn in ltColumnsValues)
                        {
                            if (IsPrimaryKeyColumn(lDt, lUpdValuesColumn.Name) || IsAutoincrementalColumn(lDt, lUpdValuesColumn.Name))
                            {
                                // Update Statement separate scan and set SET/WHERE part
                                // PrimaryKey and/or Autoincremental Column will be used in WHERE condition
                                loNewColonneStatement.RemoveByName(lUpdValuesColumn.Name);
                                ObroTec.Log?.WriteDebug("PrimaryKey and/or Autoincremental Column: " + lUpdValuesColumn.Name + ".");

                                // The first key condition has no connective. Each later one is
                                // joined by the operator taken from that field's attributes, by
                                // default AND.
                                if (!string.IsNullOrEmpty(lWhereCondition))
                                {
                                    lWhereCondition = lWhereCondition + this.GetSQLWhereOperator(lUpdValuesColumn);
                                }
                                lWhereCondition = lWhereCondition + GetSQLFormatColumnName(lUpdValuesColumn.Name) + this.GetSQLWhereConditionValue(lDt, lUpdValuesColumn);
                            }
                        }

                        if (string.IsNullOrEmpty(lWhereCondition))
                        {
                            string errorMessage = "This row in FieldCollection cannot be executed because not set PrimaryKey! " + ObroTec.NewLineInLog
                                + "Input values in FieldCollection: ";
                            if (IsDbTransactionActive)
                            {
                                throw new Exception(errorMessage + ltColumnsValues.toXMLString());
                            }
                            else
                            {
                                ObroTec.Log?.WriteError(errorMessage, ltColumnsValues);
                            }
                        }
                        else if (loNewColonneStatement.Count < 1)
                        {
                            string errorMessage = "This row in FieldCollection cannot be executed because none column will be updated! ";
                            if (IsDbTransactionActive)
                            {
                                throw new Exception(errorMessage + ltColumnsValues.toXMLString());
                            }
                            else
                            {
                                ObroTec.Log?.WriteError(errorMessage, ltColumnsValues);
                            }
                        }
                        else
                        {
                            // update statement Update-Function
                            foreach (CField lUpdValuesColumn in loNewColonneStatement)
                            {
                                // SET values are turned into SQL literals here, so ActionUpdate
                                // only has to join "column = value" pairs. An empty value becomes
                                // NULL.
                                lUpdValuesColumn.Value = this.GetSQLStatementValue(lDt, lUpdValuesColumn.Name, lUpdValuesColumn.StringValue);
                            }

                            string lFehlerText = "";
                            if (ActionUpdate(lTableName, loNewColonneStatement, lWhereCondition, ref lOutput, ref lFehlerText))
                            {
                                if (lOutput < 1)
                                {
                                    ObroTec.Log?.WriteWarning("No row was affected for this update statement!");
                                }
                                else if (lOutput == 1)
                                {
                                    ObroTec.Log?.WriteDebug("One row was successfully updated.");
                                }
                                else
                                {
                                    ObroTec.Log?.WriteWarning("Update statement was affected for " + lOutput + " rows!");
                                }
                            }
                        }
                    }
                }
                return piXplmTableCollection;
            }
            catch (Exception ex)
            {
                if (IsDbTransactionActive)
                {
                    throw;
                }
                else
                {
                    ObroTec.Log?.WriteError("Exception occured: " + ex.ToString());
                    return piXplmTableCollection;
                }
            }
        }

        /// <summary>
        /// Runs a finished UPDATE text and reports the affected-row count. A failure throws under
        /// an active transaction, otherwise it is logged and returns false.
        /// </summary>
        public virtual bool ActionUpdate(string ptSQL,
                                    ref int ptOutput,
                                    ref string ptFehlerText)
        {
            try
            {
                ptOutput = ExecuteNonQuery(ptSQL);

                return true;
            }
            catch (Exception ex)
            {
                if (IsDbTransactionActive)
                {
                    throw;
                }
                else
                {
                    ObroTec.Log?.WriteError("Exception occured: " + ex.ToString());
                    return false;
                }
            }
        }

        /// <summary>
        /// Builds "UPDATE &lt;table&gt; SET a = v1, b = v2 WHERE &lt;condition&gt;" after
        /// InitialCheckActionUpdate has passed. The values must already be SQL literals, because
        /// each Value is inserted into the text unchanged.
        /// </summary>
        public virtual bool ActionUpdate(string ptTable,
                                    IFieldCollection pxColumnsValues,
                                    string ptWhereCondition,
                                    ref int ptOutput,
                                    ref string ptFehlerText)
        {
            string lSQL = null;
            string lCommands = string.Empty;

            try
            {
                if (!InitialCheckActionUpdate(ptTable, pxColumnsValues, ptWhereCondition))
                {
                    return false;
                }

                ObroTec.Log?.WriteDebug("Input value Table: " + ptTable);
                ObroTec.Log?.WriteDebug(@"Input value ColumnsValues Collection: ", pxColumnsValues);
                ObroTec.Log?.WriteDebug("Input value WHERE Conditions: " + ptWhereCondition);

                #region generate update statement
                lSQL = "UPDATE " + GetSQLFormatTableName(ptTable) + " SET ";

                foreach (CField lColumnsValues in pxColumnsValues)
                {
                    if (!string.IsNullOrEmpty(lCommands))
                    {
                        lCommands += ", ";
                    }
                    lCommands += GetSQLFormatColumnName(lColumnsValues.Name) + " = " + lColumnsValues.Value?.ToString();
                }

                lSQL += lCommands;
                lSQL = lSQL + " WHERE " + ptWhereCondition;
                #endregion

                ObroTec.Log?.WriteDebug("SQL UPDATE Statement: " + lSQL);

                return ActionUpdate(lSQL,
                                ref ptOutput,
                                ref ptFehlerText);
            }
            catch (Exception ex)
            {
                if (IsDbTransactionActive)
                {
                    throw;
                }
                else
                {
                    ObroTec.Log?.WriteError("Exception occured: " + ex.ToString());
                    return false;
                }
            }
        }
        #endregion
        #region ActionDelete
        /// <summary>
        /// Builds one DELETE per field collection, using every field as a WHERE condition joined by
        /// the fields' operators. A row such as {Id=5} gives "Id = 5". An empty row gives an empty
        /// condition, which InitialCheckActionDelete refuses. Affected-row counts other than one
        /// are logged as warnings.
        /// </summary>
        public virtual ITableCollection ActionDelete(ITableCollection piXplmTableCollection)
        {
            string lTableName = null;
            int lOutput = 0;
            string lWhereCondition = "";
            DataTable lDt = new DataTable();

            try
            {
                foreach (CTable lTable in piXplmTableCollection)
                {
                    lTableName = lTable.Name;
                    ObroTec.Log?.WriteDebug("ActionDelete for Table: " + lTableName);

                    try
                    {
                        GetDBSchema(ref lDt, lTableName);
                    }
                    catch (Exception ex)
                    {
                        if (IsDbTransactionActive)
                        {
                            throw;
                        }
                        else
                        {
                            ObroTec.Log?.WriteError(ex.ToString());
                            continue;           // continue with next Table; we cannot create try-catch loop for all tables
                        }
                    }
                    ObroTec.Log?.WriteDebug("Database Schema for the Table [" + lTableName + "] successfully created.");

                    foreach (CFieldCollection lColumnsValues in lTable.FieldCollectionTable)
                    {
                        lWhereCondition = "";
                        foreach (CField lColumns in lColumnsValues)
                        {
                            if (!string.IsNullOrEmpty(lWhereCondition))
                            {
                                lWhereCondition = lWhereCondition + this.GetSQLWhereOperator(lColumns);
                            }

                            lWhereCondition = lWhereCondition + GetSQLFormatColumnName(lColumns.Name) + this.GetSQLWhereConditionValue(lDt, lColumns);
                        }

                        string lFehlerText = "";
                        if (ActionDelete(lTableName, lWhereCondition, ref lOutput, ref lFehlerText))
                        {

                            if (lOutput < 1)
                            {
                                ObroTec.Log?.WriteWarning("No row was affected for this delete statement!");
                            }
                            else if (lOutput == 1)
                            {
                                ObroTec.Log?.WriteDebug("One row succesfully deleted.");
                            }
                            else
                            {
                                ObroTec.Log?.WriteWarning("Delete statement was affected for " + lOutput + " rows!");
                            }
                        }
                    }
                }
                return piXplmTableCollection;
            }
            catch (Exception ex)
            {
                if (IsDbTransactionActive)
                {
                    throw;
                }
                else
                {
                    ObroTec.Log?.WriteError("Exception occured: " + ex.ToString());
                    return piXplmTableCollection;
                }
            }
        }

        /// <summary>
        /// Generates and runs the DELETE once the table and WHERE checks pass. SQLite, SQLite ODBC
        /// and Firebird get "DELETE FROM &lt;table&gt;", while other providers get "DELETE
        /// &lt;table&gt;" without FROM.
        /// </summary>
        public virtual bool ActionDelete(string ptTable,
                                    string ptWhereCondition,
                                    ref int ptOutput,
                                    ref string ptFehlerText)
        {
            string lSQL = null;

            try
            {
                if (!InitialCheckActionDelete(ptTable, ptWhereCondition))
                {
                    return false;
                }

                ObroTec.Log?.WriteDebug("Input value Table = " + ptTable);
                ObroTec.Log?.WriteDebug("Input value WHERE Conditions = " + ptWhereCondition);
                
                lSQL = "DELETE ";
                if (this.GetType() == typeof(cRecordsetSQLite) || this.GetType() == typeof(cRecordsetSQLiteOdbc) || this is cRecordsetFirebird)
                {
                    lSQL += "FROM ";
                }
                lSQL += GetSQLFormatTableName(ptTable);
                lSQL = lSQL + " WHERE " + ptWhereCondition;

                ObroTec.Log?.WriteDebug("SQL DELETE Statement: " + lSQL);

                ptOutput = ExecuteNonQuery(lSQL);

                return true;
            }
            catch (Exception ex)
            {
                if (IsDbTransactionActive)
                {
                    throw;
                }
                else
                {
                    ObroTec.Log?.WriteError("Exception occured: " + ex.ToString());
                    return false;
                }
            }
        }
        #endregion
        #region ActionRAWSQL
        /// <summary>
        /// Runs caller-supplied SQL with optional parameters and returns its rows in a new
        /// collection holding a single table named SQL_RESULT. Each row becomes a field collection
        /// of column name to text value. A statement that returns no rows gives an empty table.
        /// Empty SQL throws, other errors propagate, and the reader is always closed.
        /// </summary>
        public virtual ITableCollection ActionRAWSQL(string ptSQL, IStructure piXplmStructureRAWParameters)
        {
            ITableCollection tXPlmTableCollectionRAWReturn = null;
            ITable tXPlmTable_SQL_RESULT = null;
            IFieldCollectionTable loXPlmFieldCollectionTableRAWReturn = null;
            CFieldCollection lFieldCollection = null;

            try
            {
                if (string.IsNullOrEmpty(ptSQL))
                {
                    throw new Exception("It's not defined SQL command!");
                }

                this.CreateOrReopenClosedConnection();          // if not exists db connection

                // close an open reader
                if (mDataReader != null)
                {
                    mDataReader.Close();
                }

                ObroTec.Log?.WriteDebug("SQL: " + ptSQL);

                tXPlmTableCollectionRAWReturn = new CTableCollectionClass();
                tXPlmTable_SQL_RESULT = new CTableClass { Name = "SQL_RESULT" };
                tXPlmTableCollectionRAWReturn.Add(tXPlmTable_SQL_RESULT);

                loXPlmFieldCollectionTableRAWReturn = new CFieldCollectionTableClass();

                mDbCommand.CommandText = ptSQL;
                this.AddExecutedSQLCommand(ptSQL);

                // Provider parameters must be attached after the command has been recreated by
                // CreateOrReopenClosedConnection and before ExecuteReader. Otherwise they would be
                // lost or missing when the statement runs.
                PrepareRAWSQL(piXplmStructureRAWParameters);

                mDataReader = mDbCommand.ExecuteReader();

                if (HasRowsDataReader(mDataReader))
                {
                    while (mDataReader.Read())
                    {
                        lFieldCollection = new CFieldCollectionClass();

                        for (int i = 0; i <= mDataReader.FieldCount - 1; i++)
                        {
                            lFieldCollection.AddField(mDataReader.GetName(i), mDataReader.GetValue(i).ToString());
                        }
                        loXPlmFieldCollectionTableRAWReturn.Add(lFieldCollection);
                    }
                }

                tXPlmTable_SQL_RESULT.FieldCollectionTable = loXPlmFieldCollectionTableRAWReturn;
                return tXPlmTableCollectionRAWReturn;
            }
            catch
            {
                throw;
            }
            finally
            {
                if (mDataReader != null)
                {
                    mDataReader.Close();
                }
            }
        }
        #endregion
        #endregion
        #endregion
    }
}
