/*
 * Hides one database-specific implementation of ciRecordset behind a single public class. The
 * constructor picks that implementation once from a DBType value, and it is kept for the life of
 * the object. Each public Action method logs its input and hands the work to the implementation.
 * The writing actions then commit on success, or roll back and rethrow on failure, so each call is
 * one transaction. Static helpers read application settings and cut or remove delimited tokens
 * from text. The private members pass cursor navigation and SQL through to the implementation, and
 * SQL text is checked for comment markers first.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Configuration;

namespace ObroTec
{
    #region class cRecordset
    public class cRecordset : IDisposable
    {
        // Aufzaehlung der unterstuetzten Datenbanken
        #region Enumeration
        public enum DBType : int
        {
            /// <summary>
            /// Values start at 1, so default(DBType), which is 0, matches none of these members.
            /// </summary>
            Oracle = 1,
            MSSQL = 2,
            Oracle_ODBC = 3,
            MSSQL_ODBC = 4,
            SQLite = 5,
            SQLite_ODBC = 6,
            Firebird = 7,
            Firebird_ODBC = 8
        }
        #endregion Enumeration

        #region Services

        // der eigentliche Connector
        private ciRecordset mrsImplementation;

        /// <summary>
        /// Creates the connector for dbType and passes connString to it unchanged. The switch has
        /// no default branch, so a value outside the eight listed cases leaves the implementation
        /// field null.
        /// </summary>
        public cRecordset(DBType dbType, string connString)
        {
            switch (dbType)
            {
                case cRecordset.DBType.Oracle:
                    this.mrsImplementation = new cRecordsetODP(connString);
                    break;
                case cRecordset.DBType.MSSQL:
                    this.mrsImplementation = new cRecordsetSQL(connString);
                    break;
                case cRecordset.DBType.Oracle_ODBC:
                    this.mrsImplementation = new cRecordsetOracleOdbc(connString);
                    break;
                case cRecordset.DBType.MSSQL_ODBC:
                    this.mrsImplementation = new cRecordsetSQLOdbc(connString);
                    break;
                case cRecordset.DBType.SQLite:
                    this.mrsImplementation = new cRecordsetSQLite(connString);
                    break;
                case cRecordset.DBType.SQLite_ODBC:
                    this.mrsImplementation = new cRecordsetSQLiteOdbc(connString);
                    break;
                case cRecordset.DBType.Firebird:
                    this.mrsImplementation = new cRecordsetFirebird(connString);
                    break;
                case cRecordset.DBType.Firebird_ODBC:
                    this.mrsImplementation = new cRecordsetFirebirdOdbc(connString);
                    break;

            }
        }


        /// <summary>
        /// Disposal is left entirely to the wrapped connector, which is the only field this class
        /// holds.
        /// </summary>
        public void Dispose()
        {
            this.mrsImplementation.Dispose();
        }

        /// <summary>
        /// This is the pattern the writing actions share: log entry, call the connector, commit,
        /// log the result. The finally block logs the exit, so Enter and Leave stay paired even
        /// when an exception escapes.
        /// </summary>
        public XPlmComDataTypes.ITableCollection ActionCreateDatabase()
        {
            XPlmComDataTypes.ITableCollection loOut = null;
            try
            {
                // Logging is optional. Each log call is skipped when ObroTec.Log is null, and the
                // action behaves the same either way.
                if (ObroTec.Log != null)
                    ObroTec.Log.Enter("ActionCreateDatabase");

                if (ObroTec.Log != null)
                    ObroTec.Log.WriteDebug("Except ConnectionString no other Intput values will be used.", null);

                loOut = mrsImplementation.ActionCreateDatabase();
                // The commit happens only after the connector returns. If the connector or the
                // commit throws, the catch below rolls back instead.
                this.mrsImplementation.DoDbTransactionCommit();

                if (ObroTec.Log != null)
                    ObroTec.Log.WriteDebug("Output values: ", loOut);

                return loOut;
            }
            catch
            {
                // Any exception causes a rollback, and the bare throw rethrows the original
                // exception with its stack trace intact. If the rollback itself throws, that new
                // exception takes the original's place.
                this.mrsImplementation.DoDbTransactionRollback();
                throw;
            }
            finally
            {
                if (ObroTec.Log != null)
                    ObroTec.Log.Leave();
            }
        }

        /// <summary>
        /// Uses the same commit-or-rollback flow as ActionCreateDatabase, with the table collection
        /// logged and passed to the connector unchanged.
        /// </summary>
        public XPlmComDataTypes.ITableCollection ActionCreateTable(XPlmComDataTypes.ITableCollection piFenratraTableCollection)
        {
            XPlmComDataTypes.ITableCollection loOut = null;
            try
            {
                if (ObroTec.Log != null)
                    ObroTec.Log.Enter("ActionCreateTable");

                if (ObroTec.Log != null)
                    ObroTec.Log.WriteDebug("Intput values [TableCollection]; ", piFenratraTableCollection);

                loOut = mrsImplementation.ActionCreateTable(piFenratraTableCollection);
                this.mrsImplementation.DoDbTransactionCommit();

                if (ObroTec.Log != null)
                    ObroTec.Log.WriteDebug("Output values: ", loOut);

                return loOut;
            }
            catch
            {
                this.mrsImplementation.DoDbTransactionRollback();
                throw;
            }
            finally
            {
                if (ObroTec.Log != null)
                    ObroTec.Log.Leave();
            }
        }

        /// <summary>
        /// Unlike the other actions, reading neither commits nor rolls back. The catch only
        /// rethrows, so any exception passes straight through after the finally logs Leave.
        /// </summary>
        public XPlmComDataTypes.ITableCollection ActionRead(XPlmComDataTypes.ITableCollection piFenratraTableCollection)
        {
            XPlmComDataTypes.ITableCollection loOut = null;
            try
            {
                if (ObroTec.Log != null)
                    ObroTec.Log.Enter("ActionRead");

                if (ObroTec.Log != null)
                    ObroTec.Log.WriteDebug("Intput values [TableCollection]; ", piFenratraTableCollection);

                loOut = mrsImplementation.ActionRead(piFenratraTableCollection);

                if (ObroTec.Log != null)
                    ObroTec.Log.WriteDebug("Output values: ", loOut);

                return loOut;
            }
            catch
            {
                throw;
            }
            finally
            {
                if (ObroTec.Log != null)
                    ObroTec.Log.Leave();
            }
        }

        /// <summary>
        /// Passes the table collection to the connector's ActionCreate and then commits. The caller
        /// gets back the collection the connector returns, not the input.
        /// </summary>
        public XPlmComDataTypes.ITableCollection ActionCreate(XPlmComDataTypes.ITableCollection piFenratraTableCollection)
        {
            XPlmComDataTypes.ITableCollection loOut = null;
            try
            {
                if (ObroTec.Log != null)
                    ObroTec.Log.Enter("ActionCreate");

                if (ObroTec.Log != null)
                    ObroTec.Log.WriteDebug("Intput values [TableCollection]; ", piFenratraTableCollection);

                loOut = mrsImplementation.ActionCreate(piFenratraTableCollection);
                this.mrsImplementation.DoDbTransactionCommit();

                if (ObroTec.Log != null)
                    ObroTec.Log.WriteDebug("Output values: ", loOut);

                return loOut;
            }
            catch
            {
                this.mrsImplementation.DoDbTransactionRollback();
                throw;
            }
            finally
            {
                if (ObroTec.Log != null)
                    ObroTec.Log.Leave();
            }
        }

        /// <summary>
        /// Follows the same flow as ActionCreate but calls the connector's ActionUpdate. A failure
        /// at any point before the return triggers the rollback.
        /// </summary>
        public XPlmComDataTypes.ITableCollection ActionUpdate(XPlmComDataTypes.ITableCollection piFenratraTableCollection)
        {
            XPlmComDataTypes.ITableCollection loOut = null;
            try
            {
                if (ObroTec.Log != null)
                    ObroTec.Log.Enter("ActionUpdate");

                if (ObroTec.Log != null)
                    ObroTec.Log.WriteDebug("Intput values [TableCollection]; ", piFenratraTableCollection);

                loOut = mrsImplementation.ActionUpdate(piFenratraTableCollection);
                this.mrsImplementation.DoDbTransactionCommit();

                if (ObroTec.Log != null)
                    ObroTec.Log.WriteDebug("Output values: ", loOut);

                return loOut;
            }
            catch
            {
                this.mrsImplementation.DoDbTransactionRollback();
                throw;
            }
            finally
            {
                if (ObroTec.Log != null)
                    ObroTec.Log.Leave();
            }
        }

        /// <summary>
        /// Follows the same commit-or-rollback flow and calls the connector's ActionDelete.
        /// </summary>
        public XPlmComDataTypes.ITableCollection ActionDelete(XPlmComDataTypes.ITableCollection piFenratraTableCollection)
        {
            XPlmComDataTypes.ITableCollection loOut = null;

            try
            {
                if (ObroTec.Log != null)
                    ObroTec.Log.Enter("ActionDelete");

                if (ObroTec.Log != null)
                    ObroTec.Log.WriteDebug("Intput values [TableCollection]; ", piFenratraTableCollection);

                loOut = mrsImplementation.ActionDelete(piFenratraTableCollection);
                this.mrsImplementation.DoDbTransactionCommit();

                if (ObroTec.Log != null)
                    ObroTec.Log.WriteDebug("Output values: ", loOut);

                return loOut;
            }
            catch
            {
                this.mrsImplementation.DoDbTransactionRollback();
                throw;
            }
            finally
            {
                if (ObroTec.Log != null)
                    ObroTec.Log.Leave();
            }
        }

        /// <summary>
        /// Hands the SQL text and its parameter structure to the connector as they are. Each input
        /// is logged separately before the call, and the result is committed like the other writing
        /// actions.
        /// </summary>
        public XPlmComDataTypes.ITableCollection ActionRAWSQL(string ptSQL, XPlmComDataTypes.IStructure piFenratraStructureRAWParameters)
        {
            XPlmComDataTypes.ITableCollection loOut = null;

            try
            {
                if (ObroTec.Log != null)
                    ObroTec.Log.Enter("ActionRAWSQL");

                if (ObroTec.Log != null)
                    ObroTec.Log.WriteDebug("Intput SQL RAW; ", ptSQL);

                if (ObroTec.Log != null)
                    ObroTec.Log.WriteDebug("Intput SQL RAW parameteres [Structure]; ", piFenratraStructureRAWParameters);

                loOut = mrsImplementation.ActionRAWSQL(ptSQL, piFenratraStructureRAWParameters); 
                this.mrsImplementation.DoDbTransactionCommit();

                if (ObroTec.Log != null)
                    ObroTec.Log.WriteDebug("Output values: ", loOut);

                return loOut;
            }
            catch
            {
                this.mrsImplementation.DoDbTransactionRollback();
                throw;
            }
            finally
            {
                if (ObroTec.Log != null)
                    ObroTec.Log.Leave();
            }
        }
        /// <summary>
        /// Because ex is passed by ref, the connector can replace the caller's exception variable
        /// as well as classify it. The answer depends only on which connector is active.
        /// </summary>
        public bool IsDBException(ref Exception ex)
        {
            return this.mrsImplementation.IsDBException(ref ex);
        }

        /// <summary>
        /// Maps the runtime type of the connector back to its DBType, the reverse of the
        /// constructor's switch. A connector type without a case here reaches the throw below.
        /// </summary>
        public DBType WhichDBIsActive()
        {
            if (this.mrsImplementation is cRecordsetODP)
            {
                return DBType.Oracle;
            }
            else if (this.mrsImplementation is cRecordsetOracleOdbc)
            {
                return DBType.Oracle_ODBC;
            }
            else if (this.mrsImplementation is cRecordsetSQL)
            {
                return DBType.MSSQL;
            }
            else if (this.mrsImplementation is cRecordsetSQLOdbc)
            {
                return DBType.MSSQL_ODBC;
            }
            else if (this.mrsImplementation is cRecordsetSQLite)
            {
                return DBType.SQLite;
            }
            else if (this.mrsImplementation is cRecordsetSQLiteOdbc)
            {
                return DBType.SQLite_ODBC;
            }
            else if (this.mrsImplementation is cRecordsetFirebird)
            {
                return DBType.Firebird;
            }
            else if (this.mrsImplementation is cRecordsetFirebirdOdbc)
            {
                return DBType.Firebird_ODBC;
            }

            throw new Exception("Exception in WhichDBIsActive(): active DB-Provider doesn't exist in enumeration DBType!");
        }

        /// <summary>
        /// Reads ptKey from the application's appSettings and falls back to ptDefaultValue when the
        /// key is absent. Any exception from the lookup is swallowed, and settingValue then still
        /// holds null, so the caller gets null instead of the default.
        /// </summary>
        public static string GetSetting(string ptKey, string ptDefaultValue)
        {
            string settingValue = null;

            try
            {
                settingValue = System.Configuration.ConfigurationManager.AppSettings.Get(ptKey);

                if (settingValue == null)
                    settingValue = ptDefaultValue;
            }
            catch (Exception)
            {
            }

            return settingValue;
        }

        /// <summary>
        /// Returns the text between the first ptStart and the next ptEnde, searching from
        /// plStartPos. A case-insensitive search upper-cases only the search copy, and the result
        /// is cut from ptText, so the original casing is kept. Example: ptText "abc[def]gh",
        /// ptStart "[", ptEnde "]" and plStartPos 2 give the search copy "C[DEF]GH". The start
        /// token is at 1, so llLengStart is 2, and the end token is at 5. The result is
        /// ptText.Substring(2 + 2, 3), which is "def". Returns null when ptStart is absent.
        /// </summary>
        public static string mtExtractToken(string ptText, string ptStart, string ptEnde, int plStartPos = 0, bool pbMatchCase = false)
        {
            string lcResult = null;
            string ltTextTemp = ptText;

            // Negative start positions are clamped to 0. A position past the end of ptText still
            // makes Substring throw.
            if (plStartPos < 0)
                plStartPos = 0;

            // Der getextete Bereich soll beginnen ab Zeichen-Position
            ltTextTemp = ltTextTemp.Substring(plStartPos);

            if (!pbMatchCase)
            {
                // Falls kein Casesensitives suchen gewuenscht ist, muessen alle Suchstrings in Grossbuchstaben umgewandelt werden.
                ltTextTemp = ltTextTemp.ToUpper();
                ptStart = ptStart.ToUpper();
                ptEnde = ptEnde.ToUpper();
            }

            if (ltTextTemp.IndexOf(ptStart) >= 0)
            {
                // Anzahl der Zeichen für die Suchzeichenfolge
                int llLengStart = ltTextTemp.IndexOf(ptStart) + ptStart.Length;
                // llLengStart is the offset just past the start token, so the end token is
                // searched for only after it and never matches inside the start token.
                int llLengEnde = ltTextTemp.IndexOf(ptEnde, llLengStart);

                // When ptEnde is not found, IndexOf returns -1, and the else branch returns
                // everything after the start token up to the end of ptText.
                if (llLengEnde > 0)
                {
                    lcResult = ptText.Substring(plStartPos + llLengStart, llLengEnde - llLengStart);
                }
                else
                {
                    // Schliessendes Zeichen nicht gefunden !
                    lcResult = ptText.Substring(plStartPos + llLengStart);
                }
            }

            return lcResult;
        }

        /// <summary>
        /// Removes the first span from ptStart to ptEnde, delimiters included, searching from
        /// plStartPos. Unlike mtExtractToken, matching here is case-sensitive by default. Example:
        /// for "abc[def]gh" with "[" and "]", the start is at 3 and the end at 7, so Remove(3, 7 +
        /// 1 - 3) leaves "abcgh". If ptStart is absent, ptText is returned unchanged. If ptEnde is
        /// missing, everything from the start token onward is removed, leaving "abc".
        /// </summary>
        public static string mtRemoveToken(string ptText, string ptStart, string ptEnde, int plStartPos = 0, bool pbMatchCase = true)
        {
            string lcResult = ptText;
            string ltTextTemp = ptText;

            if (plStartPos < 0)
                plStartPos = 0;

            // Der zu entfernende Bereich soll beginnen ab Zeichen-Position
            ltTextTemp = ltTextTemp.Substring(plStartPos);

            if (!pbMatchCase)
            {
                // Falls kein Casesensitives suchen gewuenscht ist, muessen alle Suchstrings in Grossbuchstaben umgewandelt werden.
                ltTextTemp = ltTextTemp.ToUpper();
                ptStart = ptStart.ToUpper();
                ptEnde = ptEnde.ToUpper();
            }

            if (ltTextTemp.IndexOf(ptStart) >= 0)
            {
                int llLengStart = ltTextTemp.IndexOf(ptStart);
                // The end search starts after the whole start token, so when the start and end
                // delimiters are the same string they are not matched to the same occurrence.
                int llLengEnde = ltTextTemp.IndexOf(ptEnde, llLengStart + ptStart.Length);

                if (llLengEnde >= 0)
                {
                    // Offsets found in the trimmed copy are shifted back by plStartPos so they
                    // index into the full ptText.
                    lcResult = ptText.Remove(plStartPos + llLengStart, llLengEnde + ptEnde.Length - llLengStart);
                }
                else
                {
                    // Schliessendes Zeichen nicht gefunden !
                    lcResult = ptText.Remove(plStartPos + llLengStart);
                }
            }

            return lcResult;
        }

        /// <summary>
        /// Being virtual, this method can be overridden by a subclass; by default it returns the
        /// connector's record of executed SQL commands.
        /// </summary>
        public virtual XPlmComDataTypes.IFieldCollection GetExecutedSQLCommands()
        {
            return this.mrsImplementation.GetExecutedSQLCommands();
        }

        public bool Close()
        {
            return this.mrsImplementation.Close();
        }

        // Defines a SQL statement, then executes it
        bool Open(string ptSQL)
        {
            // Open, ExecuteScalar and ExecuteNonQuery have no access modifier and so are private.
            // Each one checks the SQL before the connector receives it.
            this.mCheckSQLForComment(ptSQL);
            return this.mrsImplementation.Open(ptSQL);
        }

        /// <summary>
        /// The caller's DataSet is passed by reference, so the connector can fill it or replace it.
        /// </summary>
        void GetDataSet(ref DataSet pdsCurrentDataSet)
        {
            this.mrsImplementation.GetDataSet(ref pdsCurrentDataSet);
        }

        string ExecuteScalar(string ptSQL)
        {
            this.mCheckSQLForComment(ptSQL);
            return this.mrsImplementation.ExecuteScalar(ptSQL);
        }

        private void mCheckSQLForComment(string ptSQL)
        {
            bool IsComment = false;

            // Abprüfen auf SQL Injection!
            if (ptSQL.IndexOf("--") > 0)
            {
                IsComment = true;
            }

            // Abprüfen auf SQL Injection!
            if ((ptSQL.IndexOf("/*") > 0) | (ptSQL.IndexOf("*/") > 0))
            {
                IsComment = true;
            }

            if (IsComment)
            {
                // The message is fixed and does not say which marker was found.
                throw new Exception("Recordset: Invalid user input. Ungueltige Benutzereingabe.");
            }
        }

        int ExecuteNonQuery(string ptSQL)
        {
            this.mCheckSQLForComment(ptSQL);
            return this.mrsImplementation.ExecuteNonQuery(ptSQL);
        }


        bool Close(ref string ptFehlerText)
        {
            return this.mrsImplementation.Close(ref ptFehlerText);
        }

        // Moves to the next record in a recordset
        bool Read()
        {
            return this.mrsImplementation.Read();
        }

        /// <summary>
        /// Row, Recordcount, AbsolutePosition and Eof read the connector's cursor state directly.
        /// This class keeps no copy of it, so the values change as Read and the Move methods
        /// advance the cursor.
        /// </summary>
        DataRow Row
        {
            get
            {
                return this.mrsImplementation.Row;
            }
        }

        long Recordcount
        {
            get
            {
                return this.mrsImplementation.Recordcount;
            }
        }

        /// <summary>
        /// The setter only passes the value on to the connector; this class does nothing else with
        /// it.
        /// </summary>
        string ConnectionString
        {
            get
            {
                return mrsImplementation.ConnectionString;
            }
            set
            {
                this.mrsImplementation.ConnectionString = value;
            }
        }

        long AbsolutePosition
        {
            get
            {
                return mrsImplementation.AbsolutePosition;
            }
        }

        bool Eof
        {
            get
            {
                return this.mrsImplementation.Eof;
            }
        }

        void MoveNext()
        {
            this.mrsImplementation.MoveNext();
        }

        void GetDBSchema(ref System.Data.DataTable pDt, System.String ptTabellenName)
        {
            this.mrsImplementation.GetDBSchema(ref pDt, ptTabellenName);
        }

        void MoveFirst()
        {
            this.mrsImplementation.MoveFirst();
        }

        void MoveLast()
        {
            this.mrsImplementation.MoveLast();
        }

        void MovePrevious()
        {
            this.mrsImplementation.MovePrevious();
        }

        long GetSID()
        {
            return this.mrsImplementation.GetSID();
        }

        /// <summary>
        /// Passes the six clause fragments through unchanged and leaves the building of the
        /// statement, including offset and fetch, to the active connector.
        /// </summary>
        string GenerateSQLSelectCommand(string strSQLPartSelect, string strSQLPartFrom, string strSQLPartWhere, string strSQLPartOrderBy, string strSQLPartOffset, string strSQLPartFetch)
        {
            return this.mrsImplementation.GenerateSQLSelectCommand(strSQLPartSelect, strSQLPartFrom, strSQLPartWhere, strSQLPartOrderBy, strSQLPartOffset, strSQLPartFetch);
        }

        #endregion Services

    }
    #endregion class cRecordset
}
