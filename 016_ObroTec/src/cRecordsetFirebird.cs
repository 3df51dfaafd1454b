/*
 * Provides a Firebird data layer on the FirebirdClient ADO.NET provider for the shared
 * cRecordsetDefault base. It supplies Firebird connection, adapter, command builder and parameter
 * objects, and turns table, column and value collections into Firebird SQL. Select text pages with
 * FIRST and SKIP, CREATE TABLE text uses identity columns for autoincrement, and inserts read
 * generated keys back through RETURNING into output parameters. Adapters and the schema lookup are
 * bound to the base transaction held in mDbTransaction. The ODBC subclass reuses this SQL building
 * with its own parameter objects, which changes the placeholders the insert writes.
 */
using System;
using System.Collections.Generic;
using System.Data;
using XPlmComDataTypes;
using FirebirdSql.Data.FirebirdClient;

namespace ObroTec
{
    internal class cRecordsetFirebird : cRecordsetDefault, ciRecordset
    {

        #region Class methods and declarations......#######################################################

        /// <summary>
        /// Provider tag reported through the base; the ODBC subclass overrides it with its own
        /// value.
        /// </summary>
        protected override string PROVIDER_EXCEPTION_PREFIX { get { return "{Firebird ADO.NET}"; } }

        // Class properties

        protected override bool IsDbTransactionActive => true;
        protected override bool IsInsertValueBound => true;

        /// <summary>Constructor.</summary>
        public cRecordsetFirebird() : base()
        {
        }
        /// <summary>Constructor.</summary>
        /// <param name="connString">DB connection String</param>
        public cRecordsetFirebird(string connString) : base()
        {
            // Stores the connection string and logs only ConnectionStringMasked, never the raw
            // value.
            this.ConnectionString = connString;
            ObroTec.Log?.WriteDebug("Provider ADO.NET for Firebird DB created.", null);
            ObroTec.Log?.WriteDebug("Connection String: " + ConnectionStringMasked);

        }
        #endregion


        #region DBLayer virtual methods Override ................................................  START  #######


        // db related variable or objects needs to be override with related type for the provider ADO.NET/OleDB.
        protected override IDbConnection mDbConnection { get; set; }
        /// <summary>
        /// These overrides give this class its own auto-property storage for the connection,
        /// command, reader, adapter and builder used through the base's virtual members.
        /// </summary>
        protected override IDbCommand mDbCommand { get; set; }
        protected override IDataReader mDataReader { get; set; }
        protected override IDbDataAdapter mDbDataAdapter { get; set; }
        protected override System.Data.Common.DbCommandBuilder mDbCommandBuilder { get; set; }

        public override IDbConnection CreateDbConnection()
        {
            // A new FbConnection has no connection string, so nothing connects until one is set
            // and the connection is opened.
            return new FbConnection();
        }
        public override IDbDataAdapter CreateDbDataAdapter()
        {
            return new FbDataAdapter();
        }

        /// <summary>
        /// Connection must be an FbConnection and mDbTransaction an FbTransaction or null,
        /// otherwise the casts throw InvalidCastException.
        /// </summary>
        public override IDbDataAdapter CreateDbDataAdapter(string CommandText, IDbConnection Connection)
        {
            FbDataAdapter adapter = new FbDataAdapter(CommandText, (FbConnection)Connection);
            // Attaching the base transaction makes the adapter's select run inside the transaction
            // currently open on the connection.
            adapter.SelectCommand.Transaction = (FbTransaction)base.mDbTransaction;
            return adapter;
        }

        /// <summary>
        /// The builder derives insert, update and delete commands from the adapter's select
        /// command; the adapter must be an FbDataAdapter.
        /// </summary>
        public override System.Data.Common.DbCommandBuilder CreateDBCommandBuilder(IDbDataAdapter lDbDataAdapter)
        {
            return new FbCommandBuilder((FbDataAdapter)lDbDataAdapter);
        }
        /// <summary>
        /// Creates an untyped parameter whose Firebird type follows from the Value assigned later,
        /// as in PrepareRAWSQL and ActionCreate.
        /// </summary>
        public override IDbDataParameter CreateDBParameter(string name)
        {
            return new FbParameter()
            {
                ParameterName = name
            };
        }

        
        /// <summary>
        /// Maps the generic DbType onto the Firebird type; for example DbType.DateTime becomes
        /// TimeStamp and DbType.String becomes VarChar. Only these twelve DbTypes are accepted; any
        /// other, such as Guid or AnsiString, throws.
        /// </summary>
        public override IDbDataParameter CreateDBParameter(string name, DbType type, ParameterDirection direction)
        {
            FbDbType fbDbType;
            switch(type)
            {
                case DbType.Binary: fbDbType = FbDbType.Binary; break;
                case DbType.Boolean: fbDbType = FbDbType.Boolean; break;
                case DbType.Date: fbDbType = FbDbType.Date; break;
                case DbType.DateTime: fbDbType = FbDbType.TimeStamp; break;
                case DbType.Decimal: fbDbType = FbDbType.Decimal; break;
                case DbType.Double: fbDbType = FbDbType.Double; break;
                case DbType.Int16: fbDbType = FbDbType.SmallInt; break;
                case DbType.Int32: fbDbType = FbDbType.Integer; break;
                case DbType.Int64: fbDbType = FbDbType.BigInt; break;
                case DbType.String: fbDbType = FbDbType.VarChar; break;
                case DbType.StringFixedLength: fbDbType = FbDbType.Char; break;
                case DbType.Time: fbDbType = FbDbType.Time; break;
                default: throw new Exception("Exception in CreateDBParameter, Parameter Type '" + type.ToString() + "' is not supported for this Provider!!");
            }

            return new FbParameter(name, fbDbType) { Direction = direction };
        }

        /// <summary>
        /// Runs a scalar query on the given connection and stores the converted result in mlSID. A
        /// null result converts to 0, and any failure during execution or conversion sets mlSID to
        /// -3 instead of propagating.
        /// </summary>
        private void SetSID(FbConnection con)
        {

            try
            {
                FbCommand lSIDcmd = new FbCommand();
                lSIDcmd.Connection = con;
                lSIDcmd.CommandText = "select SYS_CONTEXT('USERENV','SID') from dual";

                Object loResult = lSIDcmd.ExecuteScalar();
                mlSID = Convert.ToInt32(loResult);

            }
            catch
            {
                mlSID = -3; //can not catch the sessionid
            }
        }

        #region Methods from FENRATRAObject.IData RAW Implementation.      ...START.....
        /// <summary>
        /// Adds one parameter per field to the current command, named exactly as the field and
        /// holding its raw value. A null structure adds nothing. Parameters accumulate on
        /// mDbCommand, so names must match placeholders in its command text, and each call appends
        /// more.
        /// </summary>
        public override void PrepareRAWSQL(IStructure piFenratraStructureRAWParameters)
        {
            if (piFenratraStructureRAWParameters != null)
            {
                IDbDataParameter lDataParam;
                foreach (CField field in piFenratraStructureRAWParameters.FieldCollection)
                {
                    lDataParam = CreateDBParameter(field.Name);
                    lDataParam.Value = field.Value;
                    _ = mDbCommand.Parameters.Add(lDataParam);
                }
            }
        }

        /// <summary>
        /// Builds a paged SELECT with Firebird's FIRST and SKIP placed directly after SELECT. An
        /// offset is applied only together with a fetch size; alone it is logged and dropped.
        /// Example: fetch "10", offset "20", select "A", from "T", where "X=1", order "A" gives
        /// "SELECT  first 10 skip 20 A FROM T WHERE X=1 ORDER BY A". WHERE is always written, so
        /// the where part is expected to hold a condition.
        /// </summary>
        public override string GenerateSQLSelectCommand(string strSQLPartSelect, string strSQLPartFrom, string strSQLPartWhere, string strSQLPartOrderBy, string strSQLPartOffset, string strSQLPartFetch)
        {
            string lsSQLSelect = "SELECT ";

            if (!string.IsNullOrEmpty(strSQLPartFetch))
            {
                lsSQLSelect += " first " + strSQLPartFetch;
                if (!string.IsNullOrEmpty(strSQLPartOffset))
                {
                    lsSQLSelect += " skip " + strSQLPartOffset;
                }
            }
            else if (!string.IsNullOrEmpty(strSQLPartOffset))
            {
                ObroTec.Log?.WriteWarning("Offset parameter [" + strSQLPartOffset + "] will be ignored, because fetch (max. rows) parameter is empty.");
            }

            lsSQLSelect += " " + strSQLPartSelect + " FROM " + strSQLPartFrom + " WHERE " + strSQLPartWhere;

            if (!string.IsNullOrEmpty(strSQLPartOrderBy))
            {
                lsSQLSelect += " ORDER BY " + strSQLPartOrderBy;
            }


            return lsSQLSelect;
        }

        public override bool HasRowsDataReader(IDataReader dataReader)
        {
            // HasRows is not part of IDataReader, hence the cast; a reader of any other type
            // throws InvalidCastException.
            return ((FbDataReader)dataReader).HasRows;
        }

        /// <summary>
        /// Lets the base fill pDt first, then flags identity columns on it. The lookup needs an
        /// open mDbConnection, since it creates its command from it.
        /// </summary>
        public override void GetDBSchema(ref DataTable pDt, string ptTabellenName)
        {
            base.GetDBSchema(ref pDt, ptTabellenName);

            // the provider's schema does not mark identity columns as autoincremental; Firebird's system table names them
            using (IDbCommand lCmd = mDbConnection.CreateCommand())
            {
                // Runs the lookup inside the current base transaction.
                lCmd.Transaction = mDbTransaction;
                // TRIM strips the blank padding of the fixed-width RDB$FIELD_NAME so the names
                // match DataTable column names; only columns with a non-null identity type are
                // returned.
                lCmd.CommandText = "SELECT TRIM(RDB$FIELD_NAME) FROM RDB$RELATION_FIELDS WHERE RDB$RELATION_NAME = @table AND RDB$IDENTITY_TYPE IS NOT NULL";
                IDbDataParameter lTableParam = CreateDBParameter("@table");
                // Unquoted Firebird identifiers are stored upper-case, so the name is upper-cased
                // before comparing with RDB$RELATION_NAME.
                lTableParam.Value = ptTabellenName.ToUpper();
                lCmd.Parameters.Add(lTableParam);
                using (IDataReader lReader = lCmd.ExecuteReader())
                {
                    while (lReader.Read())
                    {
                        // Names the system table returns that pDt has no column for are skipped
                        // rather than raising an error.
                        if (pDt.Columns.Contains(lReader.GetString(0))) pDt.Columns[lReader.GetString(0)].AutoIncrement = true;
                    }
                }
            }
        }
        #endregion Methods from FENRATRAObject.IData RAW Implementation.      ...END.....




        /// <summary>
        /// Creates each input table that passes InitialCheckActionCreateTable and returns a
        /// collection of those tables, each holding a clone of the input's FieldCollectionTable[1].
        /// Column definitions come from each field's attributes IsAutoincremental, IsPrimaryKey,
        /// IsNullable, DBType and DBTypeLength, all lower-cased before comparison.
        /// </summary>
        public override ITableCollection ActionCreateTable(ITableCollection piFenratraTableCollection)
        {
            CTableCollection loOutputTableCollection = new CTableCollectionClass();
            CTable loTable = null;
            List<string> lPrimaryKeysList = new List<string>();
            string lsAutoIncrementalColumn = string.Empty;

            string lTableName = null;
            int lRowsAffected = 0;
            string lSQLCommand = null;
            string lsIsAutoincremental = string.Empty;
            string lsIsPrimaryKey = string.Empty;
            string lsIsNullable = string.Empty;
            string lsDBType = string.Empty;
            string lsDBTypeLength = string.Empty;
            try
            {
                foreach (CTable loNextTable in piFenratraTableCollection)
                {
                    lTableName = loNextTable.Name;
                    ObroTec.Log?.WriteDebug("Action CreateTable for Table: " + lTableName);

                    loTable = new CTableClass();
                    loTable.Name = lTableName;
                    loTable.FieldCollectionTable = new CFieldCollectionTableClass();

                    // Tables that fail the initial check get no CREATE TABLE and do not appear in
                    // the returned collection.
                    if (InitialCheckActionCreateTable(loNextTable))
                    {
                        //FirebirdDB is not supporting key value pairs! so currently only the Values part will be used. beause in Firebird Tables supports only one column in metadata definition.
                        loTable.FieldCollectionTable.Add(loNextTable.FieldCollectionTable[1].clone());
                        // The table joins the output collection before its CREATE TABLE is
                        // executed.
                        _ = loOutputTableCollection.Add(loTable);

                        // Reset for every table so key columns and the identity column of one
                        // table do not carry into the next.
                        lPrimaryKeysList = new List<string>();
                        lsAutoIncrementalColumn = string.Empty;
                        lSQLCommand = "CREATE TABLE " + GetSQLFormatTableName(lTableName) + " ( ";
                        bool isFirstLoop = true;
                        foreach (CField loNextField in loTable.FieldCollectionTable[1])
                        {
                            lsIsAutoincremental = string.Empty;
                            lsIsPrimaryKey = string.Empty;
                            lsIsNullable = string.Empty;
                            lsDBType = string.Empty;
                            lsDBTypeLength = string.Empty;
                            // Without attributes every value stays empty, which leads to the
                            // default branch: a nullable VARCHAR(100).
                            if (loNextField.Attributes != null)
                            {
                                lsIsAutoincremental = loNextField.Attributes.getItemByName2("IsAutoincremental").ToLower();
                                lsIsPrimaryKey = loNextField.Attributes.getItemByName2("IsPrimaryKey").ToLower();
                                lsIsNullable = loNextField.Attributes.getItemByName2("IsNullable").ToLower();
                                lsDBType = loNextField.Attributes.getItemByName2("DBType").ToLower();
                                lsDBTypeLength = loNextField.Attributes.getItemByName2("DBTypeLength").ToLower();
                            }
                            // The first autoincrement field becomes an INTEGER identity column.
                            // Setting lsDBType to "skip" keeps the switch below from writing a
                            // second type, the cleared length stops a length suffix, and nullable
                            // "false" ends the column with NOT NULL. A second autoincrement field
                            // in the same table throws.
                            if (lsIsAutoincremental == "true")
                            {
                                if (string.IsNullOrEmpty(lsAutoIncrementalColumn))
                                {
                                    lsAutoIncrementalColumn = loNextField.Name;
                                    lSQLCommand += isFirstLoop ? GetSQLFormatColumnName(loNextField.Name) : ", " + GetSQLFormatColumnName(loNextField.Name);
                                    lSQLCommand += " INTEGER GENERATED BY DEFAULT AS IDENTITY ";
                                    lsDBType = "skip";
                                    lsIsNullable = "false";
                                    lsDBTypeLength = string.Empty;

                                }
                                else
                                {
                                    throw new Exception("Transaction contains more as one autoincrement column. Oracle server allowed only one autoincrement column in the table!");
                                }
                            }
                            // Primary key fields are collected for the table constraint and forced
                            // to NOT NULL.
                            if (lsIsPrimaryKey == "true")
                            {
                                lPrimaryKeysList.Add(loNextField.Name);
                                lsIsNullable = "false";
                            }

                            // Only "integer" and "skip" have branches of their own; "string", any
                            // other value and an empty type all share the VARCHAR branch.
                            switch (lsDBType)
                            {
                                case "integer":
                                    lSQLCommand += isFirstLoop ? GetSQLFormatColumnName(loNextField.Name) : ", " + GetSQLFormatColumnName(loNextField.Name);
                                    lSQLCommand += " INTEGER";
                                    if (!string.IsNullOrEmpty(lsDBTypeLength))
                                    {
                                        lsDBTypeLength = string.Empty; //when database type is number, ignore any type length on create table
                                    }
                                    break;
                                case "string":
                                default:
                                    lSQLCommand += isFirstLoop ? GetSQLFormatColumnName(loNextField.Name) : ", " + GetSQLFormatColumnName(loNextField.Name);
                                    lSQLCommand += " VARCHAR";
                                    if (string.IsNullOrEmpty(lsDBTypeLength))
                                    {
                                        lsDBTypeLength = "100";   //set default if empty
                                    }
                                    break;
                                case "skip":
                                    break;
                            }

                            // Only the VARCHAR path keeps a length, since the integer and identity
                            // paths clear it; DBTypeLength "50" gives VARCHAR(50).
                            if (!string.IsNullOrEmpty(lsDBTypeLength))
                            {
                                lSQLCommand = lSQLCommand + "(" + lsDBTypeLength + ")";
                            }
                            if (lsIsNullable == "false")
                            {
                                lSQLCommand += " NOT NULL ";
                            }
                            else
                            {
                                lSQLCommand += " ";      // Firebird columns are nullable unless NOT NULL
                            }


                            if (isFirstLoop == true)
                            {
                                isFirstLoop = false;
                            }

                        }
                        // Example for table T with ID (IsAutoincremental and IsPrimaryKey "true")
                        // then NAME (DBType "string", no length), names shown as formatted
                        // unchanged: "CREATE TABLE T ( ID INTEGER GENERATED BY DEFAULT AS IDENTITY
                        // NOT NULL , NAME VARCHAR(100) , CONSTRAINT T_PK PRIMARY KEY ( ID))". The
                        // constraint name uses the raw table name plus "_PK".
                        if (lPrimaryKeysList.Count > 0)
                        {
                            lSQLCommand = lSQLCommand + ", CONSTRAINT " + lTableName + "_PK PRIMARY KEY ( ";
                            bool isFirstLoop2 = true;
                            foreach (string pk in lPrimaryKeysList)
                            {
                                lSQLCommand += isFirstLoop2 ? GetSQLFormatColumnName(pk) : ", " + GetSQLFormatColumnName(pk);
                                isFirstLoop2 = false;
                            }
                            lSQLCommand += ")";
                        }

                        lSQLCommand += ")";

                        ObroTec.Log?.WriteDebug("SQL Command: " + lSQLCommand);

                        // A CREATE TABLE affects no rows, so -1 or 0 counts as success and any
                        // other count only logs a warning.
                        lRowsAffected = ExecuteNonQuery(lSQLCommand);

                        if (lRowsAffected == -1 || lRowsAffected == 0)
                        {
                            ObroTec.Log?.WriteDebug("DB Table " + GetSQLFormatTableName(lTableName) + " successfull created.");
                        }
                        else
                        {
                            ObroTec.Log?.WriteWarning("Return value after SQL Command for Create table is = " + lRowsAffected + ". Excepted is 0 or -1. Check in DB this action if done successfully.");
                        }


                    }
                }
                return loOutputTableCollection;

            }
            catch (Exception ex)
            {
                if (IsDbTransactionActive)
                {
                    throw;
                }
                ObroTec.Log?.WriteError("Exception occured: " + ex.ToString());
                return loOutputTableCollection;
            }
        }


        /// <summary>
        /// Inserts one row from pxColumnsValues and, when pAutoincrementalKeys has entries, fetches
        /// the generated key values through RETURNING. ptOutput receives the count from
        /// ExecuteNonQuery. False is returned when InitialCheckActionCreate rejects the input.
        /// pAutoincrementalKeys must not be null, as its Count is read.
        /// </summary>
        public override bool ActionCreate(string ptTable, ref IFieldCollection pAutoincrementalKeys, ref IFieldCollection pxColumnsValues, ref int ptOutput)
        {

            string lsSQLCommand = null;
            string lsInsertColumnNames = string.Empty;
            string lsInsertColumnValues = string.Empty;

            try
            {

                if (!InitialCheckActionCreate(ptTable, pxColumnsValues))
                {
                    return false;
                }

                ObroTec.Log?.WriteDebug("Input value Table = " + GetSQLFormatTableName(ptTable));
                ObroTec.Log?.WriteDebug("Input value ColumnsValues Collection = ", pxColumnsValues);

                List<object> lParameterList = new List<object>();
                int lValueIndex = 0;

                // Values become parameters p0, p1, … in field order, with null sent as DBNull. For
                // fields A and B this yields "INSERT INTO T (A, B) VALUES (@p0, @p1)" with
                // FbParameter, or "VALUES (?, ?)" when a subclass creates other parameter types.
                foreach (IField field in pxColumnsValues)
                {
                    IDbDataParameter lValueParam = CreateDBParameter("p" + lValueIndex);
                    lValueParam.Value = field.Value ?? DBNull.Value;
                    lParameterList.Add(lValueParam);
                    lValueIndex += 1;

                    string lsPlaceholder = GetInsertValuePlaceholder(lValueParam);
                    lsInsertColumnNames = string.IsNullOrEmpty(lsInsertColumnNames) ? GetSQLFormatColumnName(field.Name) : lsInsertColumnNames + ", " + GetSQLFormatColumnName(field.Name);
                    lsInsertColumnValues = string.IsNullOrEmpty(lsInsertColumnValues) ? lsPlaceholder : lsInsertColumnValues + ", " + lsPlaceholder;
                }

                lsSQLCommand = "INSERT INTO " + GetSQLFormatTableName(ptTable) + " (" + lsInsertColumnNames + ") VALUES (" + lsInsertColumnValues + ")";
                ObroTec.Log?.WriteDebug("SQL INSERT Statement: " + lsSQLCommand);

                // Input parameters fill the first lOutputOffset slots and output parameters are
                // appended after them, so the output for key i sits at lOutputOffset + i; with two
                // inputs and one key, the key is read from index 2.
                int lOutputOffset = lParameterList.Count;

                if (pAutoincrementalKeys.Count > 0)
                {
                    // RETURNING lists the key columns in the same order as the output parameters
                    // created below, and the values are paired back by that order; one key ID
                    // gives " RETURNING ID".
                    lsSQLCommand += " RETURNING ";


                    bool isFirstParameterLoop = true;
                    foreach (IField field in pAutoincrementalKeys)
                    {
                        lsSQLCommand += isFirstParameterLoop ? GetSQLFormatColumnName(field.Name) : ", " + GetSQLFormatColumnName(field.Name);
                        isFirstParameterLoop = false;
                    }

                    isFirstParameterLoop = true;

                    IDbDataParameter lParam;
                    foreach (IField field in pAutoincrementalKeys)
                    {
                        // Each key gets a Decimal output parameter named by its lower-cased field
                        // name.
                        lParam = CreateDBParameter(field.Name.ToLower(), DbType.Decimal, ParameterDirection.Output);
                        lParameterList.Add(lParam);
                        isFirstParameterLoop = false;
                    }
                }

                // The list is passed by ref; the returned keys are read afterwards from its output
                // entries.
                ptOutput = ExecuteNonQuery(lsSQLCommand, ref lParameterList);
                ObroTec.Log?.WriteDebug("Database return after Insert command followed return value = " + ptOutput);

                if (pAutoincrementalKeys.Count > 0)
                {
                    int lindex = 0;
                    foreach (IField field in pAutoincrementalKeys)
                    {
                        ObroTec.Log?.WriteDebug("Created new row contains autoincremental column " + field.Name + " = " + ((IDbDataParameter)lParameterList[lOutputOffset + lindex]).Value);
                        // The key value is stored as a string, and the key field is appended to
                        // pxColumnsValues so the caller sees the new row's key beside its other
                        // values.
                        field.Value = ((IDbDataParameter)lParameterList[lOutputOffset + lindex]).Value.ToString();
                        _ = pxColumnsValues.Add(field);
                        lindex += 1;
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                if (IsDbTransactionActive)
                {
                    throw;
                }
                ObroTec.Log?.WriteError("Exception occured: " + ex.ToString());
                return false;
            }
        }

        /// <summary>
        /// The native Firebird provider binds named "@"-prefixed placeholders; any other parameter
        /// type, such as the ODBC subclass's OdbcParameter, gets a positional "?" that binds by
        /// order in the parameter list.
        /// </summary>
        private static string GetInsertValuePlaceholder(IDbDataParameter param)
        {
            return param is FbParameter ? "@" + param.ParameterName : "?";
        }
        #endregion Class methods and declarations.....END..................................................

    }
}
