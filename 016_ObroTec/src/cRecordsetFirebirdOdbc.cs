/*
 * Runs the same Firebird data layer over an ODBC driver. It inherits the SQL building of
 * cRecordsetFirebird (paged selects, CREATE TABLE, INSERT with RETURNING) but swaps in
 * System.Data.Odbc connection, adapter, command builder and parameter objects. Because its
 * parameters are OdbcParameter, the inherited insert writes positional "?" placeholders that bind
 * in list order. The table schema comes from the schema table of a zero-row query rather than from
 * Firebird's system tables. The column-type and key helpers all take that schema table, find the
 * column's row by name and read its type or flags.
 */
using System;
using System.Data;
using System.Data.Odbc;
using XPlmComDataTypes;

namespace ObroTec
{
    internal class cRecordsetFirebirdOdbc : cRecordsetFirebird, ciRecordset
    {

        #region Class methods and declarations......#######################################################

        /// <summary>
        /// Gives the ODBC path a tag distinct from the native Firebird provider's.
        /// </summary>
        protected override string PROVIDER_EXCEPTION_PREFIX { get { return "{Firebird ADO.NET.ODBC}"; } }


        /// <summary>Constructor.</summary>
        /// <param name="connString">DB connection String</param>
        public cRecordsetFirebirdOdbc(string connString) : base()
        {
            // Chains to the parent's parameterless constructor, which does nothing, so only this
            // constructor's log lines are written; the connection string is stored and masked in
            // the log as in the parent.
            this.ConnectionString = connString;
            ObroTec.Log?.WriteDebug("Provider Firebird ODBC [ADO.NET.ODBC] for Firebird DB created.", null);
            ObroTec.Log?.WriteDebug("Connection String: " + ConnectionStringMasked);

        }

        #endregion


        #region DBLayer virtual methods Override ................................................  START  #######


        // db related variable or objects needs to be override with related type for the provider ADO.NET/OleDB.
        protected override IDbConnection mDbConnection { get; set; }
        /// <summary>
        /// Redeclared so this class keeps its own storage for the shared database objects, separate
        /// from the parent's overrides.
        /// </summary>
        protected override IDbCommand mDbCommand { get; set; }
        protected override IDataReader mDataReader { get; set; }
        protected override IDbDataAdapter mDbDataAdapter { get; set; }
        protected override System.Data.Common.DbCommandBuilder mDbCommandBuilder { get; set; }

        public override IDbConnection CreateDbConnection()
        {
            // A new OdbcConnection has no connection string until one is set and the connection is
            // opened.
            return new OdbcConnection();
        }
        public override IDbDataAdapter CreateDbDataAdapter()
        {
            return new OdbcDataAdapter();
        }

        /// <summary>
        /// Connection must be an OdbcConnection and mDbTransaction an OdbcTransaction or null,
        /// otherwise the casts throw; the select then runs inside the base transaction.
        /// </summary>
        public override IDbDataAdapter CreateDbDataAdapter(string CommandText, IDbConnection Connection)
        {
            OdbcDataAdapter adapter = new OdbcDataAdapter(CommandText, (OdbcConnection)Connection);
            adapter.SelectCommand.Transaction = (OdbcTransaction)base.mDbTransaction;
            return adapter;
        }

        public override System.Data.Common.DbCommandBuilder CreateDBCommandBuilder(IDbDataAdapter lDbDataAdapter)
        {
            return new OdbcCommandBuilder((OdbcDataAdapter)lDbDataAdapter);
        }
        public override IDbDataParameter CreateDBParameter(string name)
        {
            // ODBC binds parameters by position, so this name does not link the parameter to a
            // placeholder; its order in the list does.
            return new OdbcParameter()
            {
                ParameterName = name
            };
        }

        /// <summary>
        /// Accepts more DbTypes than the native client, adding AnsiString, AnsiStringFixedLength,
        /// Byte, Guid and Single. Date and DateTime both map to DateTime, String to NVarChar and
        /// Decimal to Numeric, so the inherited insert's Decimal key outputs become Numeric. Any
        /// unlisted type, such as Object, throws.
        /// </summary>
        public override IDbDataParameter CreateDBParameter(string name, DbType type, ParameterDirection direction)
        {
            OdbcType odbType;
            switch (type)
            {
                case DbType.AnsiString: odbType = OdbcType.VarChar; break;
                case DbType.AnsiStringFixedLength: odbType = OdbcType.Char; break;
                case DbType.Binary: odbType = OdbcType.Binary; break;
                case DbType.Boolean: odbType = OdbcType.Bit; break;
                case DbType.Byte: odbType = OdbcType.TinyInt; break;
                case DbType.Date: odbType = OdbcType.DateTime; break;
                case DbType.DateTime: odbType = OdbcType.DateTime; break;
                case DbType.Decimal: odbType = OdbcType.Numeric; break;
                case DbType.Double: odbType = OdbcType.Double; break;
                case DbType.Guid: odbType = OdbcType.UniqueIdentifier; break;
                case DbType.Int16: odbType = OdbcType.SmallInt; break;
                case DbType.Int32: odbType = OdbcType.Int; break;
                case DbType.Int64: odbType = OdbcType.BigInt; break;
                case DbType.Single: odbType = OdbcType.Real; break;
                case DbType.String: odbType = OdbcType.NVarChar; break;
                case DbType.StringFixedLength: odbType = OdbcType.NChar; break;
                case DbType.Time: odbType = OdbcType.Time; break;
                default: throw new Exception("Exception in CreateDBParameter, Parameter Type '" + type.ToString() + "' is not supported for this Provider!!");
            }

            return new OdbcParameter(name, odbType) { Direction = direction };
        }

        #endregion DBLayer virtual methods Override ................................................  END    #######

        #region Firebird Specific Methods       ...START.....

        /// <summary>
        /// Replaces the parent's system-table lookup and does not call it. pDt ends up as the
        /// reader's schema table: one row per table column with name, type and key flags, not the
        /// table's data rows.
        /// </summary>
        public override void GetDBSchema(ref System.Data.DataTable pDt, string ptTabellenName)
        {
            ObroTec.Log?.WriteDebug("GetDBSchema BEGIN");


            IDataReader lReader = null;

            pDt = new DataTable(ptTabellenName);

            // Our SQL string goes here
            string lsSql = null;
            int columnNameIndex = -1;
            int columnTypeIndex = -1;

            try
            {

                // Ensures the connection is open before mDbCommand executes.
                CreateOrReopenClosedConnection();

                // WHERE 1=0 returns no rows but still yields the full column schema; KeyInfo asks
                // the provider to add key and autoincrement information to it.
                lsSql = "select * from " + GetSQLFormatTableName(ptTabellenName) + " where 1=0";

                mDbCommand.CommandText = lsSql;
                lReader = mDbCommand.ExecuteReader(CommandBehavior.KeyInfo);
                pDt = lReader.GetSchemaTable();
                columnNameIndex = pDt.Columns[SCHEMA_COLUMN_METADATA_COLUMNNAME].Ordinal;
                columnTypeIndex = pDt.Columns[SCHEMA_COLUMN_METADATA_DATATYPE].Ordinal;

                ObroTec.Log?.WriteDebug("Schema of Table [" + GetSQLFormatTableName(ptTabellenName) + "] is:  [Column name]     [Column type]");
                foreach (DataRow dataRow in pDt.Rows)
                {
                    ObroTec.Log?.WriteDebug(dataRow[columnNameIndex] + "     " + dataRow[columnTypeIndex]);
                }
            }
            catch
            {
                throw;
            }
            finally
            {
                // Closing the reader in finally releases it even when the schema read throws,
                // before the exception leaves the method.
                if (lReader != null)
                {
                    lReader.Close();
                    lReader.Dispose();
                }
            }


        }

        /// <summary>
        /// Returns the first schema row whose column name equals pColumnName exactly (ordinal,
        /// case-sensitive), or null when none matches; the Is…Column methods below rely on it.
        /// </summary>
        private DataRow GetColumnByNameFromSchemaMetadata(DataTable pDt, string pColumnName)
        {
            int columnNameIndex = pDt.Columns[SCHEMA_COLUMN_METADATA_COLUMNNAME].Ordinal;

            foreach (DataRow dataRow in pDt.Rows)
            {
                if (dataRow[columnNameIndex].ToString() == pColumnName)
                {
                    return dataRow;  //found the column info -> Schema Metadata rows
                }
            }
            return null;  //could not found the column info -> Schema Metadata rows
        }

        /// <summary>
        /// Adds a field with an empty value for each schema row whose autoincrement flag is true.
        /// pDt must be the schema table from GetDBSchema, and the flag must hold a bool or the cast
        /// throws.
        /// </summary>
        public override IFieldCollection GetAutoincrementalColumns(DataTable pDt)
        {

            IFieldCollection lFC = new CFieldCollectionClass();
            int columnNameIndex = pDt.Columns[SCHEMA_COLUMN_METADATA_COLUMNNAME].Ordinal;
            int autoincrementIndex = pDt.Columns[SCHEMA_COLUMN_METADATA_ISAUTOINCREMENT].Ordinal;
            foreach (DataRow dataRow in pDt.Rows)
            {
                if ((bool)dataRow[autoincrementIndex] == true)
                {
                    _ = lFC.AddField(dataRow[columnNameIndex].ToString(), string.Empty);
                }
            }
            return lFC;
        }

        /// <summary>
        /// Throws when the column is absent from the schema table.
        /// </summary>
        public override bool IsNumericColumn(DataTable pDt, string pColumnName)
        {
            int columnTypeIndex = pDt.Columns[SCHEMA_COLUMN_METADATA_DATATYPE].Ordinal;
            DataRow dR = GetColumnByNameFromSchemaMetadata(pDt, pColumnName);
            if (dR == null)
            {
                throw new Exception("Exception occured in IsNumericColumn('" + pColumnName + "'). Column doesn't exists!");
            }

            // The DataType cell holds a System.Type, and its TypeCode decides: typeof(int) gives
            // Int32 and true, typeof(string) gives String and false.
            System.TypeCode tc = Type.GetTypeCode((Type)dR[columnTypeIndex]);
            if ((tc == TypeCode.Byte) || (tc == TypeCode.Decimal) || (tc == TypeCode.Double) || (tc == TypeCode.Int16) || (tc == TypeCode.Int32) || (tc == TypeCode.Int64) || (tc == TypeCode.SByte) || (tc == TypeCode.Single) || (tc == TypeCode.UInt16) || (tc == TypeCode.UInt32) || (tc == TypeCode.UInt64))
            {
                return true;
            }

            return false;
        }

        public override bool IsStringColumn(DataTable pDt, string pColumnName)
        {
            int columnTypeIndex = pDt.Columns[SCHEMA_COLUMN_METADATA_DATATYPE].Ordinal;
            DataRow dR = GetColumnByNameFromSchemaMetadata(pDt, pColumnName);
            if (dR == null)
            {
                throw new Exception("Exception occured in IsStringColumn('" + pColumnName + "'). Column doesn't exists!");
            }

            // Only Char and String count as text.
            System.TypeCode tc = Type.GetTypeCode((Type)dR[columnTypeIndex]);
            if ((tc == TypeCode.Char) || (tc == TypeCode.String))
            {
                return true;
            }

            return false;
        }

        public override bool IsBooleanColumn(DataTable pDt, string pColumnName)
        {
            int columnTypeIndex = pDt.Columns[SCHEMA_COLUMN_METADATA_DATATYPE].Ordinal;
            DataRow dR = GetColumnByNameFromSchemaMetadata(pDt, pColumnName);
            if (dR == null)
            {
                throw new Exception("Exception occured in IsBooleanColumn('" + pColumnName + "'). Column doesn't exists!");
            }

            System.TypeCode tc = Type.GetTypeCode((Type)dR[columnTypeIndex]);
            if (tc == TypeCode.Boolean)
            {
                return true;
            }

            return false;
        }

        public override bool IsDateColumn(DataTable pDt, string pColumnName)
        {
            int columnTypeIndex = pDt.Columns[SCHEMA_COLUMN_METADATA_DATATYPE].Ordinal;
            DataRow dR = GetColumnByNameFromSchemaMetadata(pDt, pColumnName);
            if (dR == null)
            {
                throw new Exception("Exception occured in IsDateColumn('" + pColumnName + "'). Column doesn't exists!");
            }

            // Only DateTime counts; a TimeSpan type has TypeCode.Object and yields false.
            System.TypeCode tc = Type.GetTypeCode((Type)dR[columnTypeIndex]);
            if (tc == TypeCode.DateTime)
            {
                return true;
            }

            return false;
        }

        public override bool IsAutoincrementalColumn(DataTable pDt, string pColumnName)
        {
            int autoincrementIndex = pDt.Columns[SCHEMA_COLUMN_METADATA_ISAUTOINCREMENT].Ordinal;
            DataRow dR = GetColumnByNameFromSchemaMetadata(pDt, pColumnName);
            if (dR == null)
            {
                throw new Exception("Exception occured in IsAutoincrementalColumn('" + pColumnName + "'). Column doesn't exists!");
            }

            // Returns the driver's autoincrement flag unchanged; an unknown column throws first.
            return (bool)dR[autoincrementIndex];
        }

        public override bool IsPrimaryKeyColumn(DataTable pDt, string pColumnName)
        {
            int isKeyIndex = pDt.Columns[SCHEMA_COLUMN_METADATA_ISKEY].Ordinal;
            DataRow dR = GetColumnByNameFromSchemaMetadata(pDt, pColumnName);
            if (dR == null)
            {
                throw new Exception("Exception occured in IsPrimaryKeyColumn('" + pColumnName + "'). Column doesn't exists!");
            }

            // Reads the IsKey flag the driver filled under KeyInfo; an unknown column throws
            // first.
            return (bool)dR[isKeyIndex];
        }

        public override bool HasRowsDataReader(IDataReader dataReader)
        {
            // HasRows is read through OdbcDataReader; a reader of any other type throws
            // InvalidCastException.
            return ((OdbcDataReader)dataReader).HasRows;
        }

        #endregion Firebird Specific Methods.....END..................................................
    }
}
