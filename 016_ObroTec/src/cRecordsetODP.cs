/*
 * Implements the database access layer for Oracle through ODP.NET on top of cRecordsetDefault.
 * Factory methods give the base class Oracle connections, adapters, command builders and
 * parameters, while the other methods turn caller structures into Oracle SQL text.
 * ActionCreateTable builds one CREATE TABLE statement per input table from column attributes.
 * ActionCreate builds a parameterised INSERT with a RETURNING clause for autoincrement columns,
 * and GenerateSQLSelectCommand assembles paged SELECTs. Table and column names pass through the
 * quoting helpers, and the ODBC variant in this program derives from this class and inherits these
 * SQL builders.
 */
using Oracle.DataAccess.Client;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using XPlmComDataTypes;

namespace ObroTec
{
    // Using Oracle DataProvider ODP.NET
    internal class cRecordsetODP : cRecordsetDefault, ciRecordset
    {
        /// <summary>
        /// Provider label handed to the base class; the ODBC subclass replaces it with its own
        /// label.
        /// </summary>
        protected override string PROVIDER_EXCEPTION_PREFIX
        {
            get { return "{Oracle ODP.NET}"; }
        }

        /// <summary>
        /// Returns true unconditionally, so the catch blocks in ActionCreateTable and ActionCreate
        /// always take the rethrow branch, both for this class and for the ODBC subclass, which
        /// does not override this property.
        /// </summary>
        protected override bool IsDbTransactionActive
        {
            get { return true; }
        }
        /// <summary>
        /// Reports true to the base class; ActionCreate here binds every inserted value as a
        /// parameter instead of writing it into the SQL text.
        /// </summary>
        protected override bool IsInsertValueBound { get { return true; } }

        //Konstruktor, muss ausgeführt werden
        public cRecordsetODP()
        {
        }

        // Konstruktor, muss ausgeführt werden
        // Initialisiert die grundlegenden Zugriffselemeten auf die Datenbank (Connection, Command, DataReader),
        // sobald dieses Objekt instanziiert wird.
        // Es wird die Connection für die Datenbank geöffnet.
        public cRecordsetODP(string connString)
        {
            // Only stores the connection string and logs it; no connection object is created or
            // opened in this constructor.
            this.ConnectionString = connString;

            ObroTec.Log?.WriteDebug("Provider ODP.NET for Oracle DB created.", null);
            // Logs the masked property rather than the raw connection string.
            ObroTec.Log?.WriteDebug("Connection String: " + this.ConnectionStringMasked, null);
        }        

        /// <summary>
        /// Auto-properties overriding the base class members for connection, command, reader,
        /// adapter and command builder; the casts in PrepareRAWSQL and HasRowsDataReader expect the
        /// Oracle types in them.
        /// </summary>
        protected override IDbConnection mDbConnection { get; set; }

        protected override IDbCommand mDbCommand { get; set; }

        protected override IDataReader mDataReader { get; set; }
        
        protected override IDbDataAdapter mDbDataAdapter { get; set; }

        protected override DbCommandBuilder mDbCommandBuilder { get; set; }


        public override IDbConnection CreateDbConnection()
        {
            // Returns an unopened connection; the type chosen here decides which provider every
            // later command and cast in this class works with.
            return new OracleConnection();
        }

        public override IDbDataAdapter CreateDbDataAdapter()
        {
            return new OracleDataAdapter();
        }

        public override IDbDataAdapter CreateDbDataAdapter(string CommandText, IDbConnection Connection)
        {
            // The connection must be an OracleConnection or the cast throws; the adapter's select
            // command joins the current mDbTransaction, which may be null when no transaction is
            // open.
            return new OracleDataAdapter(CommandText, (OracleConnection)Connection)
            {
                SelectCommand = { Transaction = (OracleTransaction)mDbTransaction }
            };
        }

        public override DbCommandBuilder CreateDBCommandBuilder(IDbDataAdapter lDbDataAdapter)
        {
            // The adapter must be an OracleDataAdapter, such as one returned by
            // CreateDbDataAdapter.
            return new OracleCommandBuilder((OracleDataAdapter)lDbDataAdapter);
        }


        public override IDbDataParameter CreateDBParameter(string name)
        {
            // Parameter with only a name; type and direction stay at the ODP.NET defaults, so the
            // type follows the value assigned later.
            return new OracleParameter() { ParameterName = name };
        }

        public override IDbDataParameter CreateDBParameter(string name, DbType type, ParameterDirection direction)
        {
            OracleDbType OracleType;

            // Maps the generic DbType onto an ODP.NET type, with several DbTypes sharing one
            // target: Date and DateTime both become Oracle DATE, Time becomes TIMESTAMP, and
            // Object becomes a REF CURSOR. Any DbType not listed, such as AnsiString or Guid,
            // reaches the default branch and throws.
            switch (type)
            {
                case DbType.Binary: OracleType = OracleDbType.Blob; break; //BFILE, BLOB
                case DbType.Boolean: OracleType = (OracleDbType)134; break; //Boolean
                case DbType.Byte: OracleType = OracleDbType.Byte; break; //Byte, Int16
                case DbType.Date: OracleType = OracleDbType.Date; break; //TimeStamp
                case DbType.DateTime: OracleType = OracleDbType.Date; break; //TimeStamp
                case DbType.Decimal: OracleType = OracleDbType.Decimal; break; //Decimal, Int32
                case DbType.Double: OracleType = OracleDbType.Double; break; //Double
                case DbType.Int16: OracleType = OracleDbType.Int16; break; //Int16
                case DbType.Int32: OracleType = OracleDbType.Int32; break; //Int32, Int64, DateTime, Double, Single
                case DbType.Int64: OracleType = OracleDbType.Int64; break; //Int64
                case DbType.Object: OracleType = OracleDbType.RefCursor; break; //Object
                case DbType.Single: OracleType = OracleDbType.Single; break; //Single
                case DbType.String: OracleType = OracleDbType.Varchar2; break; //NVarchar2
                case DbType.StringFixedLength: OracleType = OracleDbType.Char; break; //Char, String
                case DbType.Time: OracleType = OracleDbType.TimeStamp; break; //IntervalDS, Object
                case DbType.Xml: OracleType = OracleDbType.XmlType; break; //Object, XmlType

                default:
                    throw new System.Exception("Exception in CreateDBParameter, Parameter Type '" + type.ToString() +
                        "' is not supported for this Provider!!");
            }

            // Name, mapped type and direction go straight to the constructor; size and value are
            // left unset.
            return new OracleParameter(name, OracleType, direction);
        }


        // Der Connection-String bezieht sich auf eine Oracle-Session,
        // das heisst, dass mit einer Oracle-Session auf mehrere Tabellen
        // in einer Datenbank zugegriffen werden kann.
        //
        // ACHTUNG:
        // Eine Transaktion wird Connection gebunden!!!
        // Es kann nicht mehr auf andere Tabellen zugegriffen werden!!!
        //
        // Managed Provider for OLE DB bildet einen Oracle-Connection-String
        // so ab, dass der Default Provider Oracle-Connection-Object genutzt wird
        // und jedoch für jeden Connection-String (DB-Connection) eine neue
        // Oracle-Oracle-Session aufgebaut wird,
        // daher kann mit diesem Connection-String bei einer laufenden Transaktion
        // nicht auf andere Tabellen zugegriffen werden.

        private void SetSID(OracleConnection con)
        {
            // Reads the session identifier of the given connection from USERENV with a scalar
            // query and stores it in mlSID. Any failure, including a result that Convert.ToInt32
            // cannot convert, is swallowed and leaves -3 in mlSID.
            try
            {
                object oSID = new OracleCommand
                {
                    Connection = con,
                    CommandText = "select SYS_CONTEXT('USERENV','SID') from dual"
                }.ExecuteScalar();
                mlSID = Convert.ToInt32(oSID);
            }
            catch
            {
                mlSID = -3;
            }
        }

        public override string GetSQLFormatTableName(string strTableName)
        {
            // Anführungszeichen am Anfang und am Ende des Tabellennamen
            if (!strTableName.StartsWith("\""))
            {
                // Only the first character is checked: Orders becomes "Orders", while a name that
                // already begins with a quote is returned unchanged. Quoted names are
                // case-sensitive in Oracle, so the caller's spelling must match the stored name
                // exactly.
                strTableName = "\"" + strTableName + "\"";
            }

            return strTableName;
        }

        public override string GetSQLFormatColumnName(string strColumnName)
        {
            // Anführungszeichen am Anfang und am Ende des Spaltennamen
            if (!strColumnName.StartsWith("\""))
            {
                // Same rule as for tables, e.g. Name becomes "Name"; quoting keeps mixed case and
                // reserved words intact.
                strColumnName = "\"" + strColumnName + "\"";
            }

            return strColumnName;
        }

        /// <summary>
        /// Expects mDbCommand to be an OracleCommand whose text already holds ':name' placeholders;
        /// BindByName makes ODP.NET match parameters by name instead of by position, so the order
        /// of the fields does not matter.
        /// </summary>
        public override void PrepareRAWSQL(IStructure piFenratraStructureRAWParameters)
        {
            // Parametersyntax für Oracle Parameter in SQL-Statment
            ((OracleCommand)mDbCommand).BindByName = true;

            // Input-Parameter vorhanden
            if (piFenratraStructureRAWParameters != null)
            {
                // Alle uebergebenen input parameters
                foreach (CField item in piFenratraStructureRAWParameters.FieldCollection)
                {
                    // Each field becomes one parameter named exactly like the field, without a
                    // colon, and a null value is sent as DBNull. With a null structure only
                    // BindByName is set and no parameters are added.
                    IDbDataParameter lDbDataparameter = CreateDBParameter(item.Name);
                    lDbDataparameter.Value = item.Value ?? DBNull.Value;

                    mDbCommand.Parameters.Add(lDbDataparameter);
                }
            }
        }

        public override string GenerateSQLSelectCommand(string strSQLPartSelect, string strSQLPartFrom, string strSQLPartWhere,
                                                            string strSQLPartOrderBy, string strSQLPartOffset, string strSQLPartFetch)
        {
            // WHERE is always emitted, so strSQLPartWhere has to hold a condition such as 1=1.
            string strSQLCommand = "SELECT " + strSQLPartSelect + " FROM " + strSQLPartFrom + " WHERE " + strSQLPartWhere;

            if (!string.IsNullOrEmpty(strSQLPartOrderBy))
            {
                strSQLCommand = strSQLCommand + " ORDER BY " + strSQLPartOrderBy;
            }

            // Example: select "*", from "T", where "1=1", no order, offset "20", fetch "10" gives
            // SELECT * FROM T WHERE 1=1 ORDER BY 1 OFFSET 20 ROWS FETCH NEXT 10 ROWS ONLY; without
            // an offset the text ends ORDER BY 1 FETCH NEXT 10 ROWS ONLY.
            if (!string.IsNullOrEmpty(strSQLPartFetch))
            {
                if (string.IsNullOrEmpty(strSQLPartOrderBy))
                {
                    strSQLCommand = strSQLCommand + " ORDER BY 1"; //hack, UNION-SELECTS would have no plausible order by, but need the offset and fetch!
                }

                if (string.IsNullOrEmpty(strSQLPartOffset))
                {
                    strSQLCommand = strSQLCommand + " FETCH NEXT " + strSQLPartFetch + " ROWS ONLY";
                }
                else
                {
                    strSQLCommand = strSQLCommand + " OFFSET " + strSQLPartOffset + " ROWS FETCH NEXT " + strSQLPartFetch + " ROWS ONLY";
                }
            }
            else if (!string.IsNullOrEmpty(strSQLPartOffset))
            {
                // An offset without a fetch count is dropped, so the query returns every matching
                // row.
                ObroTec.Log?.WriteWarning("Offset parameter [" + strSQLPartOffset + "] will be ignored, because fetch (max. rows) parameter is empty.", null);
            }

            return strSQLCommand;
        }
        
        public override bool HasRowsDataReader(IDataReader dataReader)
        {
            // The reader must be an OracleDataReader; any other reader type makes the cast throw.
            return ((OracleDataReader)dataReader).HasRows;
        }

        public override ITableCollection ActionCreateTable(ITableCollection piFenratraTableCollection)
        {
            // Returns one output table per input table that passes InitialCheckActionCreateTable,
            // holding a clone of the input's field collection at index 1; tables that fail the
            // check are skipped and absent from the result. Each table is created by its own
            // statement, so an exception stops the loop after the statements for earlier tables
            // have already run.
            CTableCollection lResultTableCollection = new CTableCollectionClass();

            CTable lNewTable = null;
            List<string> lKeyColumns = new List<string>(); //Liste mit allen PRIMARY_KEY-Spalten
            string lAutoincrementColumn = string.Empty; //ist String leer, dann KEINE AUTO_INCREMENT-Spalte gefunden. ist String nicht leer, dann enthält String den Namen der AUTI_INCREMENT-Spalte.

            string lTableName = null;
            int lRowsAffected = 0;

            string strSQLCreateTable = null;
            string lColumnName = string.Empty;
            string lColumnIsAutoincremental = string.Empty;
            string lColumnIsKey = string.Empty;
            string lColumnIsNullable = string.Empty;
            string lColumnDBType = string.Empty;
            string lColumnDBTypeInfo = string.Empty;

            try
            {
                // Jede Tabelle mit Attribut, von der Collection, wird hier einzeln abgearbeitet.
                foreach (CTable lTable in piFenratraTableCollection)
                {
                    lTableName = lTable.Name;
                    ObroTec.Log?.WriteDebug("Action CreateTable for Table: " + lTableName, null);

                    lNewTable = new CTableClass();
                    lNewTable.Name = lTableName;
                    lNewTable.FieldCollectionTable = new CFieldCollectionTableClass();

                    // Checkt die Eingabeparameter, Tabellenname und mindestens eine Spalte
                    if (InitialCheckActionCreateTable(lTable))
                    {
                        // Kopieren der Spaltenstruktur vom Quellobjekt zur Ausgabe
                        lNewTable.FieldCollectionTable.Add(lTable.FieldCollectionTable[1].clone());

                        // Initialisieren der lokalen Felder
                        lResultTableCollection.Add(lNewTable);

                        // The key list and autoincrement name are reset for each table, so the
                        // one-autoincrement rule and the primary key are checked per table.
                        lKeyColumns = new List<string>();
                        lAutoincrementColumn = string.Empty;
                        // Columns are appended after this prefix; bNoComma is true only for the
                        // first column, so every later column is preceded by ", ".
                        strSQLCreateTable = "CREATE TABLE " + GetSQLFormatTableName(lTableName) + " ( ";

                        // Hier fangen wir an die Spalten im strSQLCreateTable aufzubauen.
                        bool bNoComma = true;
                        // Only the collection at index 1 of the cloned structure is read; columns
                        // appear in the statement in its iteration order.
                        foreach (CField item in lNewTable.FieldCollectionTable[1]) //nur eine Tabelle VWDTable bearbeiten [1].
                        {
                            // Reset per column so values from the previous column do not carry
                            // over to a column without attributes.
                            lColumnName = string.Empty;
                            lColumnIsAutoincremental = string.Empty;
                            lColumnIsKey = string.Empty;
                            lColumnIsNullable = string.Empty;
                            lColumnDBType = string.Empty;
                            lColumnDBTypeInfo = string.Empty;

                            // Nur wenn Attribute vorhanden sind, die Daten auslesen.
                            if (item.Attributes != null)
                            {
                                // Attribute values are lowercased, so "True" and "TRUE" both match
                                // "true". A column without an attribute collection keeps empty
                                // strings and ends up as VARCHAR2(100) NULL through the default
                                // branch below.
                                lColumnIsAutoincremental = item.Attributes.getItemByName2("IsAutoincremental").ToLower();
                                lColumnIsKey = item.Attributes.getItemByName2("IsPrimaryKey").ToLower();
                                lColumnIsNullable = item.Attributes.getItemByName2("IsNullable").ToLower();
                                lColumnDBType = item.Attributes.getItemByName2("DBType").ToLower();
                                lColumnDBTypeInfo = item.Attributes.getItemByName2("DBTypeLength").ToLower();
                            }

                            if (lColumnIsAutoincremental == "true") //Column ist eine AUTO_INCREMENT-Spalte
                            {
                                // For the first autoincrement column the name and the identity
                                // type are written here, and the type is set to "skip" so the
                                // switch writes nothing more. Nullable is forced to false, which
                                // yields NOT NULL, and any length is cleared.
                                if (string.IsNullOrEmpty(lAutoincrementColumn))
                                {
                                    //Oracle akzeptiert nur einmal Auoincrement-Columns in einer Tabelle
                                    lAutoincrementColumn = item.Name; //Name der AUTO_INCREMENT-Spalte

                                    strSQLCreateTable = strSQLCreateTable + (bNoComma ? GetSQLFormatColumnName(item.Name) : ", " + GetSQLFormatColumnName(item.Name));
                                    strSQLCreateTable = strSQLCreateTable + " NUMBER GENERATED ALWAYS AS IDENTITY ";

                                    // ueberschreiben, wegen der sonderlogic mit Autoincrement Columns in Oracle!
                                    lColumnDBType = "skip";
                                    lColumnIsNullable = "false";
                                    lColumnDBTypeInfo = string.Empty;
                                }
                                else
                                {
                                    // A second autoincrement column in one table aborts the whole
                                    // action; the exception propagates, so later tables in the
                                    // collection are not processed.
                                    throw new System.Exception("Transaction contains more as one autoincrement column. Oracle server allowed only one autoincrement column in the table!");
                                }
                            }

                            // Key columns are only collected here and emitted later as one named
                            // constraint; forcing nullable to false makes each key column NOT
                            // NULL.
                            if (lColumnIsKey == "true") //Column ist ein Primary-Key
                            {
                                lKeyColumns.Add(item.Name);

                                // ueberschreiben, wegen der sonderlogic mit Primary Key Columns!
                                lColumnIsNullable = "false";
                            }

                            // Any type other than "integer" or "skip", including an empty one, is
                            // treated as a string column.
                            switch (lColumnDBType)
                            {
                                case "integer":
                                    strSQLCreateTable = strSQLCreateTable + (bNoComma ? GetSQLFormatColumnName(item.Name) : ", " + GetSQLFormatColumnName(item.Name));
                                    strSQLCreateTable = strSQLCreateTable + " NUMBER";
                                    if (!string.IsNullOrEmpty(lColumnDBTypeInfo))
                                    {
                                        // A given length is discarded, so an integer column is
                                        // always plain NUMBER.
                                        lColumnDBTypeInfo = string.Empty; //Oracle integer (Number) does NOT require a length number info in SQL create statement
                                    }

                                    break;

                                case "string":
                                default:
                                    strSQLCreateTable = strSQLCreateTable + (bNoComma ? GetSQLFormatColumnName(item.Name) : ", " + GetSQLFormatColumnName(item.Name));
                                    strSQLCreateTable = strSQLCreateTable + " VARCHAR2"; //NVARCHAR2
                                    // A length from DBTypeLength is kept as given, e.g. "50" gives
                                    // VARCHAR2(50).
                                    if (string.IsNullOrEmpty(lColumnDBTypeInfo))
                                    {
                                        lColumnDBTypeInfo = "100"; //ohne Length-Info generiert der ODP-Treiber nur Varchar2(1)
                                    }

                                    break;

                                case "skip":
                                    break;
                            }

                            // The length goes right after the type, so this step has to come
                            // before the NULL / NOT NULL clause.
                            if (!string.IsNullOrEmpty(lColumnDBTypeInfo))
                            {
                                strSQLCreateTable = strSQLCreateTable + "(" + lColumnDBTypeInfo + ")";
                            }

                            if (lColumnIsNullable == "false")
                            {
                                strSQLCreateTable = strSQLCreateTable + " NOT NULL ";
                            }
                            else
                            {
                                strSQLCreateTable = strSQLCreateTable + " NULL ";
                            }

                            // Every column after the first is now preceded by a comma.
                            bNoComma = false;
                        }

                        // Oracle hat keine Table-Level-Constraints on Column-List
                        // Hier wird der Table-Level-Constraint des Primary-Key aufgebaut
                        if (lKeyColumns.Count > 0)
                        {
                            // The constraint name is the unquoted table name plus _PK, e.g. table
                            // Orders gives CONSTRAINT Orders_PK, which Oracle folds to upper case.
                            strSQLCreateTable = strSQLCreateTable + ", CONSTRAINT " + lTableName + "_PK PRIMARY KEY ( ";

                            bNoComma = true;
                            foreach (string CurKey in lKeyColumns)
                            {
                                strSQLCreateTable = strSQLCreateTable + (bNoComma ? GetSQLFormatColumnName(CurKey) : ", " + GetSQLFormatColumnName(CurKey));
                                bNoComma = false;
                            }

                            strSQLCreateTable = strSQLCreateTable + ") ENABLE";
                        }

                        // Example: table T with column ID (autoincremental, primary key) and
                        // column NAME (no type, no length) gives CREATE TABLE "T" ( "ID" NUMBER
                        // GENERATED ALWAYS AS IDENTITY  NOT NULL , "NAME" VARCHAR2(100) NULL ,
                        // CONSTRAINT T_PK PRIMARY KEY ( "ID") ENABLE).
                        strSQLCreateTable = strSQLCreateTable + ")";

                        ObroTec.Log?.WriteDebug("SQL Command: " + strSQLCreateTable, null);

                        // SQL-Command ausführen
                        lRowsAffected = ExecuteNonQuery(strSQLCreateTable);

                        // A DDL statement affects no rows, so -1 and 0 count as success; any other
                        // value only produces a warning, not an error.
                        if (lRowsAffected == -1 || lRowsAffected == 0)
                        {
                            ObroTec.Log?.WriteDebug("DB Table " + GetSQLFormatTableName(lTableName) + " successfull created.", null);
                        }
                        else
                        {
                            ObroTec.Log?.WriteWarning("Return value after SQL Command for Create table is = " + lRowsAffected.ToString() +
                                ". Excepted is 0 or -1. Check in DB this action if done successfully.", null);
                        }
                    }
                }

                return lResultTableCollection;
            }
            catch (System.Exception ex)
            {
                // IsDbTransactionActive is true for this class, so the exception goes to the
                // caller; the logging branch would return the tables collected so far.
                if (IsDbTransactionActive)
                    throw;
                else
                    ObroTec.Log?.WriteError("Exception occured: " + ex.ToString(), null);
                return lResultTableCollection;
            }
        }


        /// <summary>
        /// Inserts one row into ptTable from pxColumnsValues, and ptOutput receives the
        /// ExecuteNonQuery result. When pAutoincrementalKeys is not empty, the generated key values
        /// are read back and those key fields are appended to pxColumnsValues. Returns false
        /// without touching the database when the base check rejects the input.
        /// </summary>
        public override bool ActionCreate(string ptTable, ref IFieldCollection pAutoincrementalKeys,
                                        ref IFieldCollection pxColumnsValues, ref int ptOutput)
        {
            string strSQLInsert = null;
            string strColumns = string.Empty;
            string strColumnsValues = string.Empty;

            try
            {
                // Check ob überhaupt ein bischen Arbeit vorhanden ist,
                // sonst direkt beenden.
                if (!base.InitialCheckActionCreate(ptTable, pxColumnsValues))
                {
                    return false;
                }

                ObroTec.Log?.WriteDebug("Input value Table = " + GetSQLFormatTableName(ptTable), null);
                ObroTec.Log?.WriteDebug("Input value ColumnsValues Collection = ", pxColumnsValues);

                IDbDataParameter lDbOutParam;

                List<object> lDbParams = new List<object>();
                int lInputParamCount = 0;

                // EinzelColumns und EinzelColumnsValues aufbauen, mit Beachtung - Dynamischen Anwendung - groß und kleinschreibung der Spaltennamen
                foreach (IField xFld in pxColumnsValues)
                {
                    // Input parameters are named v0, v1, … in column order, and each one's index
                    // in lDbParams equals its number; the key read-back below depends on this.
                    string lParamName = "v" + lInputParamCount.ToString();
                    IDbDataParameter lDbInParam = CreateDBParameter(lParamName);
                    lDbInParam.Value = xFld.Value ?? DBNull.Value;
                    lDbParams.Add(lDbInParam);
                    lInputParamCount++;

                    // The placeholder depends on the parameter type returned by CreateDBParameter:
                    // here an OracleParameter gives ":v0", while the ODBC subclass returns an
                    // OdbcParameter and gets a positional "?".
                    string lPlaceholder = lDbInParam is OracleParameter ? ":" + lParamName : "?";

                    // Example: columns Name and Qty give strColumns "Name", "Qty" (each quoted)
                    // and values :v0, :v1, or ?, ? under ODBC.
                    strColumns = string.IsNullOrEmpty(strColumns) ? GetSQLFormatColumnName(xFld.Name) : strColumns + ", " + GetSQLFormatColumnName(xFld.Name);
                    strColumnsValues = string.IsNullOrEmpty(strColumnsValues) ? lPlaceholder : strColumnsValues + ", " + lPlaceholder;
                }

                //Aufbau des SQL-Statement-Strings - abhängig vom Provider
                //Odp arbeitet nativ mit Oracle-Klammern und OracleBindParameter, daher :
                strSQLInsert = "INSERT INTO " + GetSQLFormatTableName(ptTable) + " (" + strColumns + ") VALUES (" + strColumnsValues + ")";

                ObroTec.Log?.WriteDebug("SQL INSERT Statement: " + strSQLInsert, null);

                // Für Autoincrement muss ein Out-Parameter existieren, der den neuen Wert der Autoincrement-Spalte enthaelt.
                bool bNoComma = true;
                // Wenn Autoincrementspalten vorhanden sind, dann holen wir die mit der RETURNING Klause zurück.
                if (pAutoincrementalKeys.Count > 0)
                {
                    // For a key ID this appends RETURNING "ID" INTO :id; bind names are the
                    // lowercased key names, and each gets a Decimal output parameter.
                    strSQLInsert = strSQLInsert + " RETURNING ";

                    foreach (IField currkey in pAutoincrementalKeys)
                    {
                        strSQLInsert = strSQLInsert + (bNoComma ? GetSQLFormatColumnName(currkey.Name) : ", " + GetSQLFormatColumnName(currkey.Name));
                        bNoComma = false;
                    }

                    strSQLInsert = strSQLInsert + " INTO ";

                    bNoComma = true;
                    foreach (IField currkey in pAutoincrementalKeys)
                    {
                        strSQLInsert = strSQLInsert + (bNoComma ? ":" + currkey.Name.ToLower() : ", :" + currkey.Name.ToLower());
                        lDbOutParam = CreateDBParameter(currkey.Name.ToLower(), DbType.Decimal, ParameterDirection.Output);

                        // Output parameters are appended after all input parameters, in key order.
                        lDbParams.Add(lDbOutParam);

                        bNoComma = false;
                    }
                }

                // The statement runs with lDbParams as its parameters, outputs included.
                ptOutput = base.ExecuteNonQuery(strSQLInsert, ref lDbParams);

                ObroTec.Log?.WriteDebug("Database return after Insert command followed return value = " + ptOutput.ToString(), null);

                // Read Out Parameter for Autoincrement value. And add this as new column in the content to the caller collection.
                if (pAutoincrementalKeys.Count > 0)
                {
                    // Read-back starts at index lInputParamCount because outputs follow inputs:
                    // with three columns, v0–v2 sit at indexes 0–2 and the first key's value is at
                    // index 3. Each value is converted to a string and the key field itself is
                    // appended to pxColumnsValues.
                    int NumOut = lInputParamCount;
                    foreach (IField currkey in pAutoincrementalKeys)
                    {
                        ObroTec.Log?.WriteDebug("Created new row contains autoincremental column " + currkey.Name + " = " + ((IDbDataParameter)lDbParams[NumOut]).Value.ToString(), null);

                        currkey.Value = ((IDbDataParameter)lDbParams[NumOut]).Value.ToString();
                        pxColumnsValues.Add(currkey);

                        NumOut++;
                    }
                }

                return true;
            }
            catch (System.Exception ex)
            {
                // As in ActionCreateTable, the exception is rethrown here, so a false return comes
                // from the initial check.
                if (IsDbTransactionActive)
                    throw;
                else
                    ObroTec.Log?.WriteError("Exception occured: " + ex.ToString(), null);
                return false;
            }
        }
    }
}
