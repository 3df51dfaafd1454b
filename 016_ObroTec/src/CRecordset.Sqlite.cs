/*
 * Connects the shared recordset base to SQLite through System.Data.SQLite. The factory overrides
 * give the base SQLite connection, adapter, builder and name-only parameter objects; the typed
 * parameter factory always throws. ActionCreateDatabase opens a connection and optionally encrypts
 * the file with the password from the connection string. ActionCreateTable and ActionCreate build
 * CREATE TABLE and INSERT text by concatenation, run it through the base ExecuteNonQuery and read
 * generated keys from the connection's last insert row id. Because this class reports a
 * transaction as always active, failures propagate to the caller.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SQLite;
using XPlmComDataTypes;

namespace ObroTec
{
    internal class cRecordsetSQLite : cRecordsetDefault, ciRecordset
    {
        protected override string PROVIDER_EXCEPTION_PREFIX { get { return "{SQLite}"; } }
        /// <summary>
        /// Fixed at true, so each catch block in this class rethrows the exception to the caller.
        /// </summary>
        protected override bool IsDbTransactionActive { get { return true; } }

        public cRecordsetSQLite() { }

        /// <summary>
        /// Only records the connection string and logs its masked form; this constructor creates no
        /// connection object.
        /// </summary>
        public cRecordsetSQLite(string connString)
        {
            // Save the ConnString and create the Connection
            ConnectionString = connString;

            ObroTec.Log?.WriteDebug("Native ADO.NET provider for SQLite created.");
            ObroTec.Log?.WriteDebug("Connection String: " + ConnectionStringMasked);
        }
        /// <summary>
        /// Auto-implemented overrides give this provider its own storage; ActionCreateDatabase and
        /// ActionCreate read mDbConnection as a SQLiteConnection, and PrepareRAWSQL writes to
        /// mDbCommand.
        /// </summary>
        protected override IDbConnection mDbConnection { get; set; }
        protected override IDbCommand mDbCommand { get; set; }
        protected override IDataReader mDataReader { get; set; }
        protected override IDbDataAdapter mDbDataAdapter { get; set; }
        protected override System.Data.Common.DbCommandBuilder mDbCommandBuilder { get; set; }

        public override IDbConnection CreateDbConnection()
        {
            return new SQLiteConnection();
        }
        public override IDbDataAdapter CreateDbDataAdapter()
        {
            return new SQLiteDataAdapter();
        }
        public override IDbDataAdapter CreateDbDataAdapter(string CommandText, IDbConnection Connection)
        {
            // Enlists the adapter's SelectCommand in the current mDbTransaction, so its reads run
            // inside the same transaction as the other commands; the connection must be a
            // SQLiteConnection, or the cast throws.
            return new SQLiteDataAdapter(CommandText, (SQLiteConnection)Connection) { SelectCommand = { Transaction = (SQLiteTransaction)this.mDbTransaction } };
        }
        public override System.Data.Common.DbCommandBuilder CreateDBCommandBuilder(IDbDataAdapter lDbDataAdapter)
        {
            // The adapter must be a SQLiteDataAdapter; the builder derives its insert, update and
            // delete commands from that adapter's SelectCommand.
            return new SQLiteCommandBuilder((SQLiteDataAdapter)lDbDataAdapter);
        }
        public override IDbDataParameter CreateDBParameter(string name)
        {
            return new SQLiteParameter { ParameterName = name };
        }
        /// <summary>
        /// Typed parameters are not offered for SQLite; every call throws, so callers must use the
        /// name-only overload.
        /// </summary>
        public override IDbDataParameter CreateDBParameter(string name, DbType type, ParameterDirection direction)
        {
            throw new Exception("Exception in CreateDBParameter, DB-Connector for SQLite Provider doesn't use FACTORING for DBParameter!");
        }

        /// <summary>
        /// Adds one name-only parameter per field of the raw-parameter structure to mDbCommand; a
        /// null structure adds nothing, and the command must already exist.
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
                    // A null Value would leave the parameter unbound, so DBNull.Value is used to
                    // send SQL NULL.
                    lDbParameter.Value = lCField.Value ?? DBNull.Value;
                    this.mDbCommand.Parameters.Add(lDbParameter);
                }
            }
        }

        /// <summary>
        /// Assembles a SELECT and adds SQLite paging when a fetch count is given. Example: select
        /// "*", from "T", where "1=1", order "Name", offset "20", fetch "10" gives "SELECT * FROM T
        /// WHERE 1=1 ORDER BY Name LIMIT 10 OFFSET 20". WHERE is always emitted, so a condition
        /// must be passed.
        /// </summary>
        public override string GenerateSQLSelectCommand(string strSQLPartSelect, string strSQLPartFrom, string strSQLPartWhere, string strSQLPartOrderBy, string strSQLPartOffset, string strSQLPartFetch)
        {
            string lStrQuery = "SELECT " + strSQLPartSelect + " FROM " + strSQLPartFrom + " WHERE " + strSQLPartWhere;

            if (!string.IsNullOrEmpty(strSQLPartOrderBy))
            {
                // results will be sorted by given expressions
                lStrQuery += (" ORDER BY " + strSQLPartOrderBy);
            }

            if (!string.IsNullOrEmpty(strSQLPartFetch))
            {
                // limit/offset/paging requested
                lStrQuery += (" LIMIT " + strSQLPartFetch);

                // SQLite's OFFSET is only valid after LIMIT, so the offset is appended only inside
                // the fetch branch; an empty offset simply starts at the first row.
                if (!string.IsNullOrEmpty(strSQLPartOffset))
                {
                    lStrQuery += (" OFFSET " + strSQLPartOffset);
                }
            }
            else if (!string.IsNullOrEmpty(strSQLPartOffset))
            {
                // offset parameter without fetch before -> bad input
                ObroTec.Log?.WriteWarning("Offset parameter [" + strSQLPartOffset + "] will be ignored, because fetch (max. rows) parameter is empty.");
            }

            return lStrQuery;
        }

        public override bool HasRowsDataReader(IDataReader dataReader)
        {
            // Only a SQLiteDataReader is accepted; any other reader makes the cast throw.
            return ((SQLiteDataReader)dataReader).HasRows;
        }

        /// <summary>
        /// Treats a column as a key when its DataColumn is marked Unique in the supplied table; a
        /// name not in the table throws instead of returning false.
        /// </summary>
        public override bool IsPrimaryKeyColumn(System.Data.DataTable pDt, string pColumnName)
        {
            System.Data.DataColumn lColumn = pDt.Columns[pColumnName];
            if (lColumn == null)
                throw new Exception("Exception occured in IsPrimaryKeyColumn('" + pColumnName + "'). Column doesn't exists!");

            return lColumn.Unique;
        }

        /// <summary>
        /// Opens the database named by the connection string and, if a password is present,
        /// encrypts it with that password. Returns a single table named "Action CreateDatabase"
        /// whose one row holds the extracted Data Source, the password and the connection's
        /// FileName. Without a Data Source it logs an error and returns an empty collection before
        /// touching any connection.
        /// </summary>
        public override ITableCollection ActionCreateDatabase()
        {
            CTableCollection lNewTableCollection = new CTableCollectionClass();
            CTable lNewTable = null;
            CFieldCollection lNewFieldCollection = null;

            string strConnAttribute = null;
            string strConnPassword = null;
            string strConnFileName = null;

            try
            {
                ObroTec.Log?.WriteDebug("Input ConnectionString: " + ConnectionStringMasked);

                // get database name
                strConnAttribute = cRecordset.mtExtractToken(this.ConnectionString, "Data Source=", ";", 0, false);
                if (string.IsNullOrEmpty(strConnAttribute))
                {
                    ObroTec.Log?.WriteError("ConnectionString doesn't contain mandatory field 'Data Source'. Action CreateDatabase will be interrupted!");
                    return lNewTableCollection;
                }

                // create database connection
                CreateOrReopenClosedConnection();

                // extract FileName
                strConnFileName = ((SQLiteConnection)this.mDbConnection).FileName;

                // get database password
                strConnPassword = cRecordset.mtExtractToken(this.ConnectionString, "Password=", ";", 0, false);
                if (string.IsNullOrEmpty(strConnPassword))
                {
                    ObroTec.Log?.WriteDebug("Database will be created without password.");
                }
                else
                {
                    ObroTec.Log?.WriteDebug("Database will be encrypted with password.");
                    ((SQLiteConnection)this.mDbConnection).ChangePassword(strConnPassword);
                }

                // Return ConnectionParameters and the FileName of created Database
                lNewTable = new CTableClass();
                lNewTable.Name = "Action CreateDatabase";
                lNewTable.FieldCollectionTable = new CFieldCollectionTableClass();
                lNewFieldCollection = new CFieldCollectionClass();
                lNewFieldCollection.Add(new CFieldClass() { Name = "Data Source", Value = strConnAttribute });
                // The password is returned as extracted, or null/empty when none was given, so the
                // caller receives the same connection parameters that were used.
                lNewFieldCollection.Add(new CFieldClass() { Name = "Password", Value = strConnPassword });
                lNewFieldCollection.Add(new CFieldClass() { Name = "FileName", Value = strConnFileName });
                // The field collection becomes the table's only row.
                lNewTable.Add(lNewFieldCollection);
                lNewTableCollection.Add(lNewTable);

                return lNewTableCollection;
            }
            catch
            {
                // Rethrows unchanged; no partial collection is returned on failure.
                throw;
            }
        }

        /// <summary>
        /// Runs one CREATE TABLE per input table that passes the base check and returns each
        /// created table with a clone of its row at index 1. Example: Id (autoincrement) and Name
        /// (no attributes) yield roughly "CREATE TABLE T( Id INTEGER PRIMARY KEY AUTOINCREMENT NOT
        /// NULL CHECK(1=1), Name TEXT (100) NULL CHECK(1=1))"; two plain key columns A and B
        /// instead end with ", PRIMARY KEY ( A, B))".
        /// </summary>
        public override ITableCollection ActionCreateTable(ITableCollection piFenratraTableCollection)
        {
            // Output for created Tables
            CTableCollection lResultTableCollection = new CTableCollectionClass();

            CTable lTable = null;
            string pAutoincrementalColumn = string.Empty;
            System.Collections.Generic.List<string> pPrimaryKeyColumns = new System.Collections.Generic.List<string>();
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
                        // added first table record of input table to returning collection
                        lTable.FieldCollectionTable.Add(lProcTable.FieldCollectionTable[1].clone());

                        // added table to result table
                        lResultTableCollection.Add(lTable);

                        pPrimaryKeyColumns = new System.Collections.Generic.List<string>();
                        pAutoincrementalColumn = string.Empty;
                        //create table
                        sql = "CREATE TABLE " + this.GetSQLFormatTableName(tblName) + "(  ";

                        bool lBlnFirstColumn = true;
                        // The loop walks the cloned row, so the returned fields and the generated
                        // columns match.
                        foreach (CField lFenratraField in lTable.FieldCollectionTable[1])
                        {
                            lStrColumnAttAutoincrement = string.Empty;
                            lStrColumnType = string.Empty;
                            lStrColumnAttPrimKey = string.Empty;
                            lStrColumnAttNullable = string.Empty;
                            lStrColumnTypeLength = string.Empty;
                            if (lFenratraField.Attributes != null)
                            {
                                // Lower-casing lets attribute values match "true", "false" and
                                // "integer" regardless of case.
                                lStrColumnAttAutoincrement = lFenratraField.Attributes.getItemByName2("IsAutoincremental").ToLower();
                                lStrColumnAttPrimKey = lFenratraField.Attributes.getItemByName2("IsPrimaryKey").ToLower();
                                lStrColumnAttNullable = lFenratraField.Attributes.getItemByName2("IsNullable").ToLower();
                                lStrColumnType = lFenratraField.Attributes.getItemByName2("DBType").ToLower();
                                lStrColumnTypeLength = lFenratraField.Attributes.getItemByName2("DBTypeLength").ToLower();
                            }

                            // In SQLite, AUTOINCREMENT is only allowed on an inline INTEGER
                            // PRIMARY KEY, so that column carries its key inline and is never
                            // added to the table-level key list.
                            if (lStrColumnAttAutoincrement == "true")
                            {
                                if (string.IsNullOrEmpty(pAutoincrementalColumn))
                                {
                                    pAutoincrementalColumn = lFenratraField.Name;
                                    sql += lBlnFirstColumn ? this.GetSQLFormatColumnName(pAutoincrementalColumn) : ", " + this.GetSQLFormatColumnName(pAutoincrementalColumn);
                                    sql += " INTEGER PRIMARY KEY AUTOINCREMENT"; // PRIMARY KEY AUTOINCREAMENT
                                    // Marking the column as key and its type as "skip" keeps the
                                    // switch from appending a second type and makes the column NOT
                                    // NULL.
                                    lStrColumnAttPrimKey = "true";
                                    lStrColumnType = "skip";
                                    lStrColumnAttNullable = "false";
                                    lStrColumnTypeLength = string.Empty;
                                }
                                else
                                    throw new Exception("Transaction contains more as one autoincremental column. SQLite server allowed only one autoincremental column in the table!");
                            }

                            // The autoincrement column is excluded here because its key is already
                            // inline. A plain key column that comes after an autoincrement column
                            // throws, since a table can have only one primary key.
                            if (lStrColumnAttPrimKey == "true" && lStrColumnAttAutoincrement != "true")
                            {
                                // ignore primary keys with autoincrement!
                                if (!string.IsNullOrEmpty(pAutoincrementalColumn))
                                {
                                    throw new Exception("SQLite table cannot combine AUTOINCREMENTAL column with other else PRIMARY KEY column!");
                                }
                                pPrimaryKeyColumns.Add(lFenratraField.Name);
                                lStrColumnAttNullable = "false";
                            }
                            // "integer" maps to INTEGER and drops any length. "skip" emits
                            // nothing. Every other value, including empty, becomes TEXT with a
                            // length of 100 unless one is given; SQLite accepts a numeric argument
                            // after a type name and does not limit the stored text by it.
                            switch ((lStrColumnType))
                            {
                                case "integer":
                                    {
                                        sql += lBlnFirstColumn ? this.GetSQLFormatColumnName(lFenratraField.Name) : ", " + this.GetSQLFormatColumnName(lFenratraField.Name);
                                        sql += " INTEGER ";
                                        if (!string.IsNullOrEmpty(lStrColumnTypeLength))
                                        {
                                            // Length is not supported for this SQL Server type 
                                            lStrColumnTypeLength = string.Empty;
                                        }
                                        break;
                                    }
                                case "string":
                                default:
                                    {
                                        sql += lBlnFirstColumn ? this.GetSQLFormatColumnName(lFenratraField.Name) : ", " + this.GetSQLFormatColumnName(lFenratraField.Name);
                                        sql += " TEXT ";
                                        if (string.IsNullOrEmpty(lStrColumnTypeLength))
                                        {
                                            // Column length default is 100
                                            lStrColumnTypeLength = "100";
                                        }
                                        break;
                                    }
                                case "skip":
                                    {
                                        //do nothing
                                        break;
                                    }
                            }
                            
                            // The length text is inserted verbatim, giving for example "TEXT
                            // (50)".
                            if (!string.IsNullOrEmpty(lStrColumnTypeLength))
                            {
                                // COLUMN (Value from field attribute DBTYPELENGTH)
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

                            // add column type loose-able checking
                            // http://sqlite.org/src/tktview/e299fcd57451262e21020d531239bf94ba40ccff
                            sql += " CHECK(1=1) ";

                            lBlnFirstColumn = false; // help for generation ", " - everybody except first column will generate ", " before column name
                        }
                        // Composite or single plain keys go into one table-level PRIMARY KEY
                        // clause, in the order the fields appeared.
                        if (pPrimaryKeyColumns.Count > 0)
                        {
                            sql += ", PRIMARY KEY ( ";
                            bool first = true;
                            foreach (string lKeyColumn in pPrimaryKeyColumns)
                            {
                                sql += first ? this.GetSQLFormatColumnName(lKeyColumn) : ", " + this.GetSQLFormatColumnName(lKeyColumn);
                                first = false;
                            }
                            sql += ")";
                        }

                        // Closes the column list in both cases, unlike the keyed/unkeyed split in
                        // the SQL Server variant.
                        sql += ") ";

                        ObroTec.Log?.WriteDebug("SQL Command: " + sql);
                        rowsAffected = this.ExecuteNonQuery(sql);
                        // -1 or 0 from ExecuteNonQuery counts as success for DDL; any other count
                        // is only logged as a warning.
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
        /// Inserts one row from pxColumnsValues, stores the affected-row count in ptOutput and
        /// reads the connection's LastInsertRowId. When pAutoincrementalKeys has a key, that id is
        /// written into the key field at index 1, which is then appended to pxColumnsValues.
        /// pAutoincrementalKeys must not be null, because its Count is read unchecked.
        /// </summary>
        public override bool ActionCreate(string ptTable, ref IFieldCollection pAutoincrementalKeys, ref IFieldCollection pxColumnsValues, ref int ptOutput)
        {
            string strSQLStatement = null;
            string strTblColumns = string.Empty;
            string strTblValues = string.Empty;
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
                    if (!string.IsNullOrEmpty(strTblColumns))
                    {
                        strTblColumns = strTblColumns + ", ";
                    }
                    strTblColumns = strTblColumns + GetSQLFormatColumnName(lColumn.Name);

                    if (!string.IsNullOrEmpty(strTblValues))
                    {
                        strTblValues = strTblValues + ", ";
                    }
                    // StringValue is spliced in as-is, so each value must already be valid SQL
                    // literal text; nothing here quotes, escapes or parameterizes it.
                    strTblValues = strTblValues + lColumn.StringValue;
                }

                strSQLStatement = "INSERT INTO " + this.GetSQLFormatTableName(ptTable) + "(" + strTblColumns + ") VALUES (" + strTblValues + ")";
                
                ObroTec.Log?.WriteDebug("SQL INSERT Statement: " + strSQLStatement);
                // Unlike the SQL Server variant, ptOutput receives the count reported by the
                // database, normally 1 for a single-row insert.
                ptOutput = this.ExecuteNonQuery(strSQLStatement);

                // LastInsertRowId is per connection, so it must be read right after the INSERT on
                // the same connection; for an INTEGER PRIMARY KEY AUTOINCREMENT column the rowid
                // equals that column's value.
                long newID = ((SQLiteConnection)this.mDbConnection).LastInsertRowId;

                if (pAutoincrementalKeys.Count > 0)
                {
                    // return value contains key of new autoincrement record
                    pAutoincrementalKeys[1].Value = newID.ToString();
                    // add autoincrement key to collection, which will be returned to caller
                    pxColumnsValues.Add(pAutoincrementalKeys[1]);
                    ObroTec.Log?.WriteDebug("Created new row; AUTOINCREMENT column [" + pAutoincrementalKeys[1].Name + "] contains new value = " + newID.ToString());
                }
                else
                {
                    ObroTec.Log?.WriteDebug("Created new row (no AUTOINCREMENT column defined). Implicite SQLite column rowid = " + newID.ToString() + ". Output value = " + ptOutput.ToString());
                }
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
