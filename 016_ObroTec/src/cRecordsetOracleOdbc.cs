/*
 * Reaches Oracle through ODBC by deriving from the ODP.NET class and replacing each provider
 * factory with its System.Data.Odbc counterpart, so the inherited CREATE TABLE, INSERT and paged
 * SELECT builders run over ODBC connections. ODBC binds parameters by position, so PrepareRAWSQL
 * rewrites ':name' placeholders into '?' and adds parameters in the same order. GetDBSchema fills
 * a schema table with one row per column. The column-type helpers and GetAutoincrementalColumns
 * look names up in such a table through GetColumnByNameFromSchemaMetadata, so the DataTable they
 * receive has to be one of these schema tables.
 */
using System;
using System.Collections;
using System.Data;
using System.Data.Common;
using System.Data.Odbc;
using XPlmComDataTypes;
using System.Text.RegularExpressions;
using System.Linq;
using System.Collections.Generic;

namespace ObroTec
{
    // Using ODBC DataProvider on Oracle DB.
    internal class cRecordsetOracleOdbc : cRecordsetODP, ciRecordset
    {
        /// <summary>
        /// Only the label differs; members not overridden here, including IsDbTransactionActive,
        /// come from cRecordsetODP.
        /// </summary>
        protected override string PROVIDER_EXCEPTION_PREFIX
        {
            get { return "{Oracle ADO.NET.ODBC}"; }
        }

        // Konstruktor, muss ausgeführt werden
        // Initialisiert die grundlegenden Zugriffselemeten auf die Datenbank (Connection, Command, DataReader),
        // sobald dieses Objekt instanziiert wird.
        // Es wird die Connection für die Datenbank geöffnet.
        public cRecordsetOracleOdbc(string connString)
        {
            // Only stores and logs the string; the implicit call goes to the parent's empty
            // parameterless constructor, so the ODP.NET debug messages are not written.
            this.ConnectionString = connString;
             ObroTec.Log?.WriteDebug("Provider Oracle ODBC [ADO.NET.ODBC] for Oracle DB created.", null);
             ObroTec.Log?.WriteDebug("Connection String: " + ConnectionStringMasked, null);
        }     

        /// <summary>
        /// Redeclared overrides; the casts in this class expect Odbc types in them.
        /// </summary>
        protected override IDbConnection mDbConnection { get; set; }

        protected override IDbCommand mDbCommand { get; set; }
        

        protected override IDataReader mDataReader { get; set; }
        

        protected override IDbDataAdapter mDbDataAdapter { get; set; }
        

        protected override DbCommandBuilder mDbCommandBuilder { get; set; }



        public override IDbConnection CreateDbConnection()
        {
            // Returns an unopened OdbcConnection, so the stored connection string has to be in
            // ODBC form.
            return new System.Data.Odbc.OdbcConnection();
        }

        public override IDbDataAdapter CreateDbDataAdapter()
        {
            return new System.Data.Odbc.OdbcDataAdapter();
        }

        public override IDbDataAdapter CreateDbDataAdapter(string CommandText, IDbConnection Connection)
        {
            // The connection must be an OdbcConnection; the select command joins the current
            // mDbTransaction, which is null when no transaction is open.
            return new OdbcDataAdapter(CommandText, (System.Data.Odbc.OdbcConnection)Connection)
            {
                SelectCommand = { Transaction = (System.Data.Odbc.OdbcTransaction)mDbTransaction }
            };
        }

        public override DbCommandBuilder CreateDBCommandBuilder(IDbDataAdapter lDbDataAdapter)
        {
            return new System.Data.Odbc.OdbcCommandBuilder((OdbcDataAdapter)lDbDataAdapter);
        }


        public override IDbDataParameter CreateDBParameter(string name)
        {
            // Name-only parameter; the ODBC provider binds by position, so the order in which
            // parameters are added is what counts.
            return new OdbcParameter() { ParameterName = name };
        }

        public override IDbDataParameter CreateDBParameter(string name, DbType type, ParameterDirection direction)
        {
            OdbcType lODBCType;

            // Unlike the ODP.NET mapping, AnsiString and Guid are accepted here, while Object and
            // Xml are not and throw. Decimal maps to Numeric, which is what ActionCreate's key
            // output parameters receive.
            switch (type)
            {
                case DbType.AnsiString: lODBCType = OdbcType.VarChar; break;
                case DbType.AnsiStringFixedLength: lODBCType = OdbcType.Char; break;
                case DbType.Binary: lODBCType = OdbcType.Binary; break;
                case DbType.Boolean: lODBCType = OdbcType.Bit; break;
                case DbType.Byte: lODBCType = OdbcType.TinyInt; break;
                case DbType.Date: lODBCType = OdbcType.DateTime; break;
                case DbType.DateTime: lODBCType = OdbcType.DateTime; break;
                case DbType.Decimal: lODBCType = OdbcType.Numeric; break;
                case DbType.Double: lODBCType = OdbcType.Double; break;
                case DbType.Guid: lODBCType = OdbcType.UniqueIdentifier; break;
                case DbType.Int16: lODBCType = OdbcType.SmallInt; break;
                case DbType.Int32: lODBCType = OdbcType.Int; break;
                case DbType.Int64: lODBCType = OdbcType.BigInt; break;
                case DbType.Single: lODBCType = OdbcType.Real; break;
                case DbType.String: lODBCType = OdbcType.NVarChar; break;
                case DbType.StringFixedLength: lODBCType = OdbcType.NChar; break;
                case DbType.Time: lODBCType = OdbcType.Time; break;
                default:
                    throw new System.Exception("Exception in CreateDBParameter, Parameter Type '" + type.ToString() +
                        "' is not supported for this Provider!!");
            }

            return new OdbcParameter(name, lODBCType) { Direction = direction };
        }

        
        public override void GetDBSchema(ref DataTable pDt, string ptTabellenName)
        {
            ObroTec.Log?.WriteDebug("GetDBSchema BEGIN", null);

            IDataReader iDataReader = null;

            pDt = new DataTable(ptTabellenName);

            string SQLMetadataQuery = null;
            int lNameOrd = -1;
            int lTypeOrd = -1;

            try
            {
                // Opens or reopens the connection before mDbCommand is used.
                CreateOrReopenClosedConnection();

                // The condition 1=0 returns no rows, so only column metadata is read; KeyInfo asks
                // the provider to add key and autoincrement information to the schema table.
                SQLMetadataQuery = "select * from " + GetSQLFormatTableName(ptTabellenName ) + " where 1=0";
                mDbCommand.CommandText = SQLMetadataQuery;
                iDataReader = mDbCommand.ExecuteReader(CommandBehavior.KeyInfo);

                // The DataTable created above is replaced by the schema table: one row per column
                // of the queried table, not the table's data.
                pDt = iDataReader.GetSchemaTable();
                lNameOrd = pDt.Columns[SCHEMA_COLUMN_METADATA_COLUMNNAME].Ordinal;
                lTypeOrd = pDt.Columns[SCHEMA_COLUMN_METADATA_DATATYPE].Ordinal;

                ObroTec.Log?.WriteDebug("Schema of Table [" + GetSQLFormatTableName(ptTabellenName) + "] is:  [Column name]     [Column type]", null);
                foreach (DataRow dRow in pDt.Rows)
                {
                    ObroTec.Log?.WriteDebug(dRow.ItemArray[lNameOrd]?.ToString() + "     " + dRow.ItemArray[lTypeOrd]?.ToString(), null);
                }
            }
            catch
            {
                throw;
            }
            finally
            {
                // The reader is closed on success and on failure, so later commands on the same
                // connection are not blocked by an open reader.
                if (iDataReader != null)
                {
                    iDataReader.Close();
                    iDataReader.Dispose();
                }
            }
        }


        /// <summary>
        /// Linear scan with an exact, case-sensitive comparison; returns null when no row matches,
        /// and the callers below turn that into an exception.
        /// </summary>
        private DataRow GetColumnByNameFromSchemaMetadata(DataTable pDt, string pColumnName)
        {
            int lNameOrd = pDt.Columns[SCHEMA_COLUMN_METADATA_COLUMNNAME].Ordinal;

            foreach (DataRow metadataRow in pDt.Rows)
            {
                if (metadataRow.ItemArray[lNameOrd].ToString() == pColumnName)
                {
                    return metadataRow;
                }
            }

            return null;
        }


        public override IFieldCollection GetAutoincrementalColumns(DataTable pDt)
        {
            IFieldCollection lResultColumns = new CFieldCollectionClass();

            // Each schema row whose autoincrement flag is true yields a field with that column
            // name and an empty value. The flag is cast directly to bool, so a DBNull in it makes
            // the cast throw.
            int lNameOrd = pDt.Columns[SCHEMA_COLUMN_METADATA_COLUMNNAME].Ordinal;
            int lIsAutoIncrementOrd = pDt.Columns[SCHEMA_COLUMN_METADATA_ISAUTOINCREMENT].Ordinal;

            foreach (DataRow metadataRow in pDt.Rows)
            {
                if ((bool)metadataRow.ItemArray[lIsAutoIncrementOrd] == true)
                {
                    lResultColumns.AddField(metadataRow.ItemArray[lNameOrd].ToString(), string.Empty);
                }
            }

            return lResultColumns;
        }
        

        public override bool IsNumericColumn(DataTable pDt, string pColumnName)
        {
            // The DataType cell holds a System.Type, e.g. typeof(decimal) gives TypeCode.Decimal
            // and true, while typeof(string) gives false; Char, Boolean and DateTime count as
            // non-numeric.
            int lTypeOrd = pDt.Columns[SCHEMA_COLUMN_METADATA_DATATYPE].Ordinal;
            DataRow lMetadataColumn = GetColumnByNameFromSchemaMetadata(pDt, pColumnName);

            if (lMetadataColumn == null)
            {
                throw new System.Exception("Exception occured in IsNumericColumn('" + pColumnName + "'). Column doesn't exists!");
            }

            TypeCode lTypeCode = Type.GetTypeCode((Type)lMetadataColumn.ItemArray[lTypeOrd]);

            switch (lTypeCode)
            {
                case System.TypeCode.Decimal:
                case System.TypeCode.Double:
                case System.TypeCode.Int16:
                case System.TypeCode.Int32:
                case System.TypeCode.Int64:
                case System.TypeCode.Single:
                case System.TypeCode.UInt16:
                case System.TypeCode.UInt32:
                case System.TypeCode.UInt64:
                case System.TypeCode.Byte:
                case System.TypeCode.SByte:
                    return true;

                default:
                    return false;
            }
        }

        public override bool IsStringColumn(DataTable pDt, string pColumnName)
        {
            int lTypeOrd = pDt.Columns[SCHEMA_COLUMN_METADATA_DATATYPE].Ordinal;
            DataRow lMetadataColumn = GetColumnByNameFromSchemaMetadata(pDt, pColumnName);

            if (lMetadataColumn == null)
            {
                throw new System.Exception("Exception occured in IsStringColumn('" + pColumnName + "'). Column doesn't exists!");
            }

            // Char and String are the only type codes that count as string columns.
            TypeCode lTypeCode = Type.GetTypeCode((Type)lMetadataColumn[lTypeOrd]);

            if (lTypeCode == System.TypeCode.Char || lTypeCode == System.TypeCode.String)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        public override bool IsBooleanColumn(DataTable pDt, string pColumnName)
        {
            int lTypeOrd = pDt.Columns[SCHEMA_COLUMN_METADATA_DATATYPE].Ordinal;
            DataRow lMetadataColumn = GetColumnByNameFromSchemaMetadata(pDt, pColumnName);

            if (lMetadataColumn == null)
            {
                throw new System.Exception("Exception occured in IsBooleanColumn('" + pColumnName + "'). Column doesn't exists!");
            }

            TypeCode lTypeCode = Type.GetTypeCode((Type)lMetadataColumn[lTypeOrd]);

            if (lTypeCode == System.TypeCode.Boolean)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        public override bool IsDateColumn(DataTable pDt, string pColumnName)
        {
            int lTypeOrd = pDt.Columns[SCHEMA_COLUMN_METADATA_DATATYPE].Ordinal;
            DataRow lMetadataColumn = GetColumnByNameFromSchemaMetadata(pDt, pColumnName);

            if (lMetadataColumn == null)
            {
                throw new System.Exception("Exception occured in IsDateColumn('" + pColumnName + "'). Column doesn't exists!");
            }

            TypeCode lTypeCode = Type.GetTypeCode((Type)lMetadataColumn[lTypeOrd]);

            if (lTypeCode == System.TypeCode.DateTime)
            {
                return true;
            }
            else
            {
                return false;
            }
        }


        public override bool IsAutoincrementalColumn(DataTable pDt, string pColumnName)
        {
            int lIsAutoIncrementOrd = pDt.Columns[SCHEMA_COLUMN_METADATA_ISAUTOINCREMENT].Ordinal;
            DataRow lMetadataColumn = GetColumnByNameFromSchemaMetadata(pDt, pColumnName);

            if (lMetadataColumn == null)
            {
                throw new System.Exception("Exception occured in IsAutoincrementalColumn('" + pColumnName + "'). Column doesn't exists!");
            }

            // Same direct bool cast as in GetAutoincrementalColumns.
            return (bool)lMetadataColumn.ItemArray[lIsAutoIncrementOrd];
        }


        public override bool IsPrimaryKeyColumn(DataTable pDt, string pColumnName)
        {
            int lIsKeyOrd = pDt.Columns[SCHEMA_COLUMN_METADATA_ISKEY].Ordinal;
            DataRow lMetadataColumn = GetColumnByNameFromSchemaMetadata(pDt, pColumnName);

            if (lMetadataColumn == null)
            {
                throw new System.Exception("Exception occured in IsPrimaryKeyColumn('" + pColumnName + "'). Column doesn't exists!");
            }

            // The key flag is part of the schema because GetDBSchema reads with KeyInfo.
            return (bool)lMetadataColumn.ItemArray[lIsKeyOrd];
        }


        public override void PrepareRAWSQL(IStructure piFenratraStructureRAWParameters)
        {
            // Oracle-Style-Parameter ":P_NAME" werden in ODBC-Platzhalter "?" umgewandelt
            if (piFenratraStructureRAWParameters != null)
            {
                // A quoted literal '...' is matched first and returned unchanged, so a colon
                // inside a string literal is not taken as a parameter; only the second alternative
                // fills group 1.
                Regex regex = new Regex("'[^']*'|\\:(\\w+)");
                int paramCount = 0;

                this.mDbCommand.CommandText = regex.Replace(this.mDbCommand.CommandText, delegate (Match m)
                {
                    if (!m.Groups[1].Success)
                    {
                        return m.Value;
                    }
                    string key = m.Groups[1].Value;
                    object value = piFenratraStructureRAWParameters.getFieldByName(key).Value;

                    // paramCount counts placeholders across the whole statement, so names stay
                    // distinct, e.g. :x used twice gives x_0 and x_1.
                    string parameterName = string.Format("{0}_{1}", key, paramCount++);

                    // Strings and byte arrays are enumerable but are sent as one value; null also
                    // takes this branch, because null is not IEnumerable, and is sent as DBNull.
                    if (value is string || value is byte[] || !(value is IEnumerable))
                    {
                        IDbDataParameter dbDataParam = this.CreateDBParameter(parameterName);
                        dbDataParam.Value = value ?? DBNull.Value;

                        this.mDbCommand.Parameters.Add(dbDataParam);
                        return "?";
                    }

                    // Aufzaehlungen werden in einzelne Parameter aufgeloest
                    IEnumerable<object> vals = ((IEnumerable)value).Cast<object>();
                    int count = 0;

                    foreach (object enumItemValue in vals)
                    {
                        IDbDataParameter itemParam = this.CreateDBParameter(string.Format("{0}_{1}", parameterName, count++));
                        itemParam.Value = enumItemValue ?? DBNull.Value;

                        this.mDbCommand.Parameters.Add(itemParam);
                    }

                    return string.Join(",", vals.Select(_ => "?"));
                });

                // With a null structure the command text is left unchanged and no parameters are
                // added.
                ObroTec.Log?.WriteDebug("modified SQL: " + this.mDbCommand.CommandText, null);
            }
        }


        public override bool HasRowsDataReader(IDataReader dataReader)
        {
            // The reader must be an OdbcDataReader or the cast throws.
            return ((OdbcDataReader)dataReader).HasRows;
        }
    }
}
