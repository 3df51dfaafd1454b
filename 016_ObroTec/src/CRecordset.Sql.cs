/*
 * Connects the shared recordset base to Microsoft SQL Server through the SqlClient classes. The
 * factory overrides give the base SqlConnection, SqlDataAdapter, SqlCommandBuilder and
 * SqlParameter objects, and they cast incoming interfaces to their SqlClient types, so only
 * SqlClient objects may be passed in. PrepareRAWSQL binds raw-SQL fields to the current command,
 * so that command must already exist. ActionCreateTable and ActionCreate build CREATE TABLE and
 * INSERT text by concatenating field attributes and values, then run it through the base
 * ExecuteNonQuery and ExecuteScalar. Because this class reports a transaction as always active,
 * failures in both methods propagate to the caller.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Data.SqlTypes;
using XPlmComDataTypes;

namespace ObroTec
{
    internal class cRecordsetSQL : cRecordsetDefault, ciRecordset
    {
        protected override string PROVIDER_EXCEPTION_PREFIX { get { return "{MSSQL ADO.NET}"; } }
        /// <summary>
        /// Fixed at true, so each catch block in this class rethrows the exception to the caller.
        /// </summary>
        protected override bool IsDbTransactionActive { get { return true; } }

        public cRecordsetSQL() { }

        /// <summary>
        /// Only records the connection string and logs its masked form; this constructor creates no
        /// connection object.
        /// </summary>
        public cRecordsetSQL(string connString)
        {
            // Save the ConnString and create the Connection
            ConnectionString = connString;

            ObroTec.Log?.WriteDebug("Native Microsoft provider ADO.NET for MS SQL DB created.");
            ObroTec.Log?.WriteDebug("Connection String: " + ConnectionStringMasked);
        }
        /// <summary>
        /// Auto-implemented overrides give this provider its own storage for the connection,
        /// command, reader, adapter and builder; PrepareRAWSQL below reads mDbCommand, so a command
        /// must be set before it runs.
        /// </summary>
        protected override IDbConnection mDbConnection { get; set; }
        protected override IDbCommand mDbCommand { get; set; }
        protected override IDataReader mDataReader { get; set; }
        protected override IDbDataAdapter mDbDataAdapter { get; set; }
        protected override System.Data.Common.DbCommandBuilder mDbCommandBuilder { get; set; }

        public override IDbConnection CreateDbConnection()
        {
            return new SqlConnection();
        }
        public override IDbDataAdapter CreateDbDataAdapter()
        {
            return new SqlDataAdapter();
        }
        public override IDbDataAdapter CreateDbDataAdapter(string CommandText, IDbConnection Connection)
        {
            // Enlists the adapter's SelectCommand in the current mDbTransaction, because SqlClient
            // refuses to run a command on a connection with a pending local transaction unless the
            // command carries that transaction. The connection must be a SqlConnection, or the
            // cast throws InvalidCastException.
            return new SqlDataAdapter(CommandText, (SqlConnection)Connection) { SelectCommand = { Transaction = (SqlTransaction)this.mDbTransaction } };
        }
        public override System.Data.Common.DbCommandBuilder CreateDBCommandBuilder(IDbDataAdapter lDbDataAdapter)
        {
            // The adapter must be a SqlDataAdapter; the builder derives its insert, update and
            // delete commands from that adapter's SelectCommand.
            return new SqlCommandBuilder((SqlDataAdapter)lDbDataAdapter);
        }
        public override IDbDataParameter CreateDBParameter(string name)
        {
            return new SqlParameter { ParameterName = name };
        }

        /// <summary>
        /// Translates the provider-neutral DbType into a SqlDbType through fifteen fixed cases:
        /// String becomes VarChar, Double becomes Float and Binary becomes Image. Any other DbType,
        /// for example Guid, throws, so callers must stay within the listed types.
        /// </summary>
        public override IDbDataParameter CreateDBParameter(string name, DbType type, ParameterDirection direction)
        {
            SqlDbType sqlDbType;
            switch (type)
            {
                case DbType.Binary:
                    sqlDbType = SqlDbType.Image;
                    break;
                case DbType.Boolean:
                    sqlDbType = SqlDbType.Bit;
                    break;
                case DbType.Byte:
                    sqlDbType = SqlDbType.TinyInt;
                    break;
                case DbType.Date:
                    sqlDbType = SqlDbType.Date;
                    break;
                case DbType.DateTime:
                    sqlDbType = SqlDbType.DateTime;
                    break;
                case DbType.Decimal:
                    sqlDbType = SqlDbType.Decimal;
                    break;
                case DbType.Double:
                    sqlDbType = SqlDbType.Float;
                    break;
                case DbType.Int16:
                    sqlDbType = SqlDbType.SmallInt;
                    break;
                case DbType.Int32:
                    sqlDbType = SqlDbType.Int;
                    break;
                case DbType.Int64:
                    sqlDbType = SqlDbType.BigInt;
                    break;
                case DbType.Object:
                    sqlDbType = SqlDbType.Variant;
                    break;
                case DbType.String:
                    sqlDbType = SqlDbType.VarChar;
                    break;
                case DbType.StringFixedLength:
                    sqlDbType = SqlDbType.Char;
                    break;
                case DbType.Time:
                    sqlDbType = SqlDbType.Time;
                    break;
                case DbType.Xml:
                    sqlDbType = SqlDbType.Xml;
                    break;
                default:
                    throw new Exception("Exception in CreateDBParameter, Parameter Type '" + type.ToString() + "' is not supported for this Provider!!");
            }

            // Only name, type and direction are set; size, precision and scale keep their
            // SqlParameter defaults.
            return new SqlParameter(name, sqlDbType) { Direction = direction };
        }

        /// <summary>
        /// Adds one parameter per field of the raw-parameter structure to mDbCommand, named after
        /// the field. A null structure adds nothing. Parameters accumulate on the existing command,
        /// so it must be created first.
        /// </summary>
        public override void PrepareRAWSQL(IStructure piFenratraStructureRAWParameters)
        {
            IDbDataParameter lDbParameter;
            if (piFenratraStructureRAWParameters != null)
            {
                // Parameter zuordnen
                foreach (CField lCField in piFenratraStructureRAWParameters.FieldCollection)
                {
                    lDbParameter = this.CreateDBParameter(lCField.Name);
                    // A parameter whose Value is null is treated by ADO.NET as not supplied, so
                    // null is replaced by DBNull.Value to send SQL NULL.
                    lDbParameter.Value = lCField.Value ?? DBNull.Value;
                    this.mDbCommand.Parameters.Add(lDbParameter);
                }
            }
        }

        public override bool HasRowsDataReader(IDataReader dataReader)
        {
            // Only a SqlDataReader is accepted; any other reader makes the cast throw.
            return ((SqlDataReader)dataReader).HasRows;
        }
        /// <summary>
        /// Assembles a SELECT from its parts and adds SQL Server paging when a fetch count is
        /// given. Example: select "*", from "T", where "1=1", no order, offset empty, fetch "10"
        /// gives "SELECT * FROM T WHERE 1=1 ORDER BY 1 OFFSET 0 ROWS FETCH FIRST 10 ROWS ONLY".
        /// </summary>
        public override string GenerateSQLSelectCommand(string strSQLPartSelect, string strSQLPartFrom, string strSQLPartWhere, string strSQLPartOrderBy, string strSQLPartOffset, string strSQLPartFetch)
        {
            // WHERE is always emitted, so callers must pass a condition, for example "1=1", even
            // when they want no filter.
            string lStrQuery = "SELECT " + strSQLPartSelect + " FROM " + strSQLPartFrom + " WHERE " + strSQLPartWhere;

            if (!string.IsNullOrEmpty(strSQLPartOrderBy))
            {
                // results will be sorted by given expressions
                lStrQuery += (" ORDER BY " + strSQLPartOrderBy);
            }

            // SQL Server accepts OFFSET/FETCH only after an ORDER BY, which is why a placeholder
            // ordering on the first column is added when none is given.
            if (!string.IsNullOrEmpty(strSQLPartFetch))
            {
                // limit/offset/paging requested
                // Requires OrderBy statement!
                if (string.IsNullOrEmpty(strSQLPartOrderBy))
                {
                    // if order by doesn't set put something as dummy 
                    lStrQuery += " ORDER BY 1";
                }

                // An empty offset with a fetch count means "start at the first row", so it becomes
                // 0.
                if (string.IsNullOrEmpty(strSQLPartOffset))
                {
                    strSQLPartOffset = "0";
                }

                // offset parameter means count from the begin of query to the first record, which we read
                lStrQuery += (" OFFSET " + strSQLPartOffset + " ROWS FETCH FIRST " + strSQLPartFetch + " ROWS ONLY");
            }
            else if (!string.IsNullOrEmpty(strSQLPartOffset))
            {
                // offset parameter without fetch before -> bad input
                ObroTec.Log?.WriteWarning("Offset parameter [" + strSQLPartOffset + "] will be ignored, because fetch (max. rows) parameter is empty.");
            }

            return lStrQuery;
        }

        /// <summary>
        /// Runs one CREATE TABLE per input table that passes the base check. Each created table is
        /// returned under its name with a clone of its row at index 1. Example: Id (autoincrement),
        /// Name (no attributes) and Code (integer, primary key) yield roughly "CREATE TABLE T( Id
        /// int IDENTITY(1,1) NOT NULL, Name VARCHAR(100) NULL, Code INT NOT NULL, CONSTRAINT PK_T
        /// PRIMARY KEY CLUSTERED (Code ASC) WITH(...) ON[PRIMARY]) ON[PRIMARY]".
        /// </summary>
        public override ITableCollection ActionCreateTable(ITableCollection piFenratraTableCollection)
        {
            // Output for created Tables
            CTableCollection lResultTableCollection = new CTableCollectionClass();

            CTable lTable = null;
            System.Collections.Generic.List<string> pPrimaryKeyColumns = new System.Collections.Generic.List<string>();
            string pAutoincrementalColumn = string.Empty;
            string tblName = null;
            int rowsAffected = 0;
            string sql = null;
            string lStrColumnAttAutoincrement = string.Empty;
            string lStrColumnType = string.Empty;
            string lStrColumnAttPrimKey = string.Empty;
            string lStrColumnAttNullable = string.Empty;
            string lStrColumnTypeLength = string.Empty;

            try
            {
                foreach (CTable lProcTable in piFenratraTableCollection)
                {
                    // Init fields
                    tblName = lProcTable.Name;
                    ObroTec.Log?.WriteDebug("Action CreateTable for Table: " + tblName);
                    lTable = new CTableClass(); // Output table create empty, will contain Tablename and ONLY fields necessary to change for the new table name back!
                    lTable.Name = tblName;
                    lTable.FieldCollectionTable = new CFieldCollectionTableClass();

                    // Tables that fail the base check are skipped silently and do not appear in
                    // the result collection.
                    if (base.InitialCheckActionCreateTable(lProcTable))
                    {
                        // The column loop below walks this clone rather than the input table, so
                        // the returned row and the generated columns come from the same fields.
                        lTable.FieldCollectionTable.Add(lProcTable.FieldCollectionTable[1].clone());
                        lResultTableCollection.Add(lTable);

                        // Key list and identity column are reset for each table, so the
                        // one-identity rule applies per table.
                        pPrimaryKeyColumns = new System.Collections.Generic.List<string>();
                        pAutoincrementalColumn = string.Empty;
                        //create table
                        sql = "CREATE TABLE " + this.GetSQLFormatTableName(tblName) + "(  ";

                        bool lBlnFirstColumn = true;
                        foreach (CField lFenratraField in lTable.FieldCollectionTable[1])
                        {
                            lStrColumnAttAutoincrement = string.Empty;
                            lStrColumnType = string.Empty;
                            lStrColumnAttPrimKey = string.Empty;
                            lStrColumnAttNullable = string.Empty;
                            lStrColumnTypeLength = string.Empty;
                            if (lFenratraField.Attributes != null)
                            {
                                // Attribute values are lower-cased, so "True", "TRUE" and "true"
                                // all match the comparisons below.
                                lStrColumnAttAutoincrement = lFenratraField.Attributes.getItemByName2("IsAutoincremental").ToLower();
                                lStrColumnAttPrimKey = lFenratraField.Attributes.getItemByName2("IsPrimaryKey").ToLower();
                                lStrColumnAttNullable = lFenratraField.Attributes.getItemByName2("IsNullable").ToLower();
                                lStrColumnType = lFenratraField.Attributes.getItemByName2("DBType").ToLower();
                                lStrColumnTypeLength = lFenratraField.Attributes.getItemByName2("DBTypeLength").ToLower();
                            }

                            // Columns: Autoincremental
                            if (lStrColumnAttAutoincrement == "true")
                            {
                                // A second autoincrement column in the same table throws. Because
                                // the catch rethrows, the rest of the collection is abandoned,
                                // while tables already created by earlier ExecuteNonQuery calls
                                // stay.
                                if (string.IsNullOrEmpty(pAutoincrementalColumn))
                                {
                                    pAutoincrementalColumn = lFenratraField.Name;
                                    sql += lBlnFirstColumn ? this.GetSQLFormatColumnName(pAutoincrementalColumn) : ", " + this.GetSQLFormatColumnName(pAutoincrementalColumn);
                                    sql += " int IDENTITY(1,1) ";
                                    // Setting the type to "skip" makes the switch add no second
                                    // type, and the cleared length keeps "(n)" off the IDENTITY
                                    // column; the column is always NOT NULL.
                                    lStrColumnType = "skip";
                                    lStrColumnAttNullable = "false";
                                    lStrColumnTypeLength = string.Empty;
                                }
                                else
                                    throw new Exception("Transaction contains more as one autoincrement column. MS SQL server allowed only one autoincrement column in the table!");
                            }


                            // Columns: Primary key
                            if (lStrColumnAttPrimKey == "true")
                            {
                                // Key columns are forced NOT NULL. An autoincrement column marked
                                // IsPrimaryKey also lands in this list and so in the constraint.
                                pPrimaryKeyColumns.Add(lFenratraField.Name);
                                lStrColumnAttNullable = "false";
                            }

                            // "integer" maps to INT and drops any length. The "skip" marker set
                            // above emits nothing. Every other value, including an empty or
                            // unknown type, becomes VARCHAR with a length of 100 unless one is
                            // given.
                            switch ((lStrColumnType))
                            {
                                case "integer":
                                    sql += lBlnFirstColumn ? this.GetSQLFormatColumnName(lFenratraField.Name) : ", " + this.GetSQLFormatColumnName(lFenratraField.Name);
                                    sql += (" INT");
                                    if (!string.IsNullOrEmpty(lStrColumnTypeLength))
                                    {
                                        // Length is not supported for this SQL Server type 
                                        lStrColumnTypeLength = string.Empty;
                                    }
                                    break;
                                case "string":
                                default:
                                    sql += lBlnFirstColumn ? this.GetSQLFormatColumnName(lFenratraField.Name) : ", " + this.GetSQLFormatColumnName(lFenratraField.Name);
                                    sql += (" VARCHAR");
                                    if (string.IsNullOrEmpty(lStrColumnTypeLength))
                                    {
                                        // Column length default is 100
                                        lStrColumnTypeLength = "100";
                                    }
                                    break;
                                case "skip":
                                    break;
                            }
                            
                            // The length text is inserted verbatim, so "max" yields VARCHAR(max)
                            // and "50" yields VARCHAR(50).
                            if (!string.IsNullOrEmpty(lStrColumnTypeLength))
                            {
                                sql += "(" + lStrColumnTypeLength + ")";
                            }

                            // Only an explicit "false" gives NOT NULL; an empty or missing
                            // IsNullable attribute produces NULL.
                            if (lStrColumnAttNullable == "false")
                            {
                                sql += " NOT NULL ";
                            }
                            else
                            {
                                sql += " NULL ";
                            }

                            lBlnFirstColumn = false; // help for generation ", " - everybody excepts first column will generate ", " before column name
                        }
                        // The constraint name is "PK_" plus the raw table name, not the formatted
                        // one. Key columns keep the order in which they appeared among the fields.
                        if (pPrimaryKeyColumns.Count > 0)
                        {
                            sql += ", CONSTRAINT PK_" + tblName + " PRIMARY KEY CLUSTERED ( ";
                            bool first = true;
                            foreach (string lKeyColumn in pPrimaryKeyColumns)
                            {
                                sql += first ? this.GetSQLFormatColumnName(lKeyColumn) : ", " + this.GetSQLFormatColumnName(lKeyColumn);
                                sql += " ASC ";
                                first = false;
                            }
                            sql += ")";
                            sql += "WITH(PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON[PRIMARY] ";
                            // This closing parenthesis ends the column list opened after CREATE
                            // TABLE; the one before WITH only closes the key column list.
                            sql += ") ON[PRIMARY]";
                        }
                        else
                        {
                            // Without keys, only the column list is closed.
                            sql += ") ";
                        }

                        ObroTec.Log?.WriteDebug("SQL Command: " + sql);
                        rowsAffected = this.ExecuteNonQuery(sql);
                        // SqlClient's ExecuteNonQuery returns -1 for DDL statements, so -1 or 0
                        // counts as success; any other count is only logged as a warning.
                        if (rowsAffected == -1 || rowsAffected == 0)
                        {
                            ObroTec.Log?.WriteDebug("DB Table '" + tblName + "' successfull created.");
                        }
                        else
                        {
                            ObroTec.Log?.WriteWarning("Return value after SQL Command for Create table is = " + rowsAffected.ToString() + ". Excepted is 0 or -1. Check in DB this action if done successfully.");
                        }
                    }
                }
                return lResultTableCollection;
            }
            catch (Exception ex)
            {
                if (IsDbTransactionActive) 
                    throw; 
                else 
                    ObroTec.Log?.WriteError("Exception occured: " + ex.ToString());
                return lResultTableCollection;
            }
        }

        /// <summary>
        /// Inserts one row built from pxColumnsValues. When pAutoincrementalKeys holds a key, it
        /// also reads back the generated identity, stores it in the key field at index 1 and
        /// appends that field to pxColumnsValues. pAutoincrementalKeys must not be null, because
        /// its Count is read without a check.
        /// </summary>
        public override bool ActionCreate(string ptTable, ref IFieldCollection pAutoincrementalKeys, ref IFieldCollection pxColumnsValues, ref int ptOutput)
        {
            string sql = null;
            string lStrTblColumns = string.Empty;
            string lStrTblValues = string.Empty;
            string strResult = "";
            try
            {
                if (!InitialCheckActionCreate(ptTable, pxColumnsValues))
                {
                    return false;
                }

                ObroTec.Log?.WriteDebug("Input value Table = " + GetSQLFormatTableName(ptTable));
                ObroTec.Log?.WriteDebug("Input value ColumnsValues Collection = ", pxColumnsValues);
                foreach (CField lColumn in pxColumnsValues)
                {
                    if (!string.IsNullOrEmpty(lStrTblColumns))
                    {
                        lStrTblColumns = lStrTblColumns + ", ";
                    }
                    lStrTblColumns = lStrTblColumns + GetSQLFormatColumnName(lColumn.Name);

                    if (!string.IsNullOrEmpty(lStrTblValues))
                    {
                        lStrTblValues = lStrTblValues + ", ";
                    }
                    // StringValue is spliced in as-is, so each value must already be valid SQL
                    // literal text, for example quoted strings; nothing here quotes, escapes or
                    // parameterizes it.
                    lStrTblValues = lStrTblValues + lColumn.StringValue;
                }

                if (pAutoincrementalKeys.Count == 0)
                {
                    sql = "INSERT INTO " + this.GetSQLFormatTableName(ptTable) + "(" + lStrTblColumns + ") VALUES (" + lStrTblValues + ")";
                }
                else
                {
                    // OUTPUT INSERTED makes the INSERT return the new identity as a single value.
                    // Example: key Id, columns Name and Code give "INSERT INTO T(Name, Code)
                    // OUTPUT INSERTED.Id VALUES ('A', 5)". Only the key at index 1 is used, and
                    // its name is not passed through GetSQLFormatColumnName.
                    sql = "INSERT INTO " + this.GetSQLFormatTableName(ptTable) + "(" + lStrTblColumns + ") OUTPUT INSERTED." + pAutoincrementalKeys[1].Name + " VALUES (" + lStrTblValues + ")";
                }

                ObroTec.Log?.WriteDebug("SQL INSERT Statement: " + sql);
                // Without an OUTPUT clause the scalar result carries no identity and is only
                // logged.
                strResult = this.ExecuteScalar(sql);

                if (pAutoincrementalKeys.Count > 0)
                {
                    // return value contains key of new autoincrement record
                    pAutoincrementalKeys[1].Value = strResult;
                    // add autoincrement key to collection, which will be returned to caller
                    pxColumnsValues.Add(pAutoincrementalKeys[1]);
                    ObroTec.Log?.WriteDebug("Created new row; AUTOINCREMENT column [" + pAutoincrementalKeys[1].Name + "] contains new value = " + strResult);
                }
                else
                {
                    ObroTec.Log?.WriteDebug("Created new row (no AUTOINCREMENT column defined). Output value = " + strResult);
                }
                // Success always reports 1 row, whatever the database returned.
                ptOutput = 1;
                return true;
            }
            catch (Exception ex)
            {
                if (IsDbTransactionActive) 
                    throw; 
                else 
                    ObroTec.Log?.WriteError("Exception occured: " + ex.ToString());
                return false;
            }
        }
    }
}
