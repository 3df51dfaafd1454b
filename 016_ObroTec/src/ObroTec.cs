/*
 * Takes an XPlm document, sets up the shared logger and passes the document by name to a private
 * handler that runs a database action and returns a new document. If SetWelriVik is called before
 * Invoke, the logger is built from the input's WelriVik structure and marked as owned; otherwise
 * Invoke creates a singleton logger on every call. Invoke reads functionmodule from the XPlmHeader
 * structure, finds a private instance method of that name by reflection and calls it with the
 * input. CRUD_SQL picks a database type from the header's Database field, runs the CRUDAction
 * through a cRecordset and returns a clone of the input parameters whose tables hold the results.
 */
using System;
using System.IO;
using System.Data.Common;
using System.Reflection;
using XPlmComDataTypes;
using WelriVik;

namespace ObroTec
{
    public class ObroTec
    {
        /// <summary>
        /// Static, so every instance and every cRecordset shares one logger, and each new
        /// assignment replaces it for all of them. While it is null, every Log?. call in the
        /// program does nothing.
        /// </summary>
        public static WelriVik.LogWrapper Log { get; set; }
        public static string NewLineInLog = Environment.NewLine;

        /// <summary>
        /// Set only by SetWelriVik. It stops Invoke from replacing that logger and lets the
        /// finalizer close it.
        /// </summary>
        private bool bLogCreatedByMyself = false;

        /// <summary>
        /// Call this before Invoke so that the configured logger is used. If the input has no
        /// WelriVik structure, nothing changes and Invoke falls back to the singleton logger.
        /// </summary>
        public void SetWelriVik(IXPlmDocument pInput)
        {
            // The structure is taken with clone() before its Title field is set, and the logger is
            // configured from the clone's fields.
            IStructure xStructure = pInput.ParameterList.StructureCollection.getItemByName("WelriVik")?.clone();
            if (xStructure != null)
            {
                Log = new WelriVik.LogWrapper { Tag = "DBCON" };
                IField xField = xStructure.FieldCollection.getItemByName("Title");
                if (xField == null)
                {
                    xStructure.FieldCollection.AddField("Title", "ObroTec");
                }
                else
                {
                    xField.Value = "ObroTec";
                }
                // bLogCreatedByMyself is set only after Create2 returns, so a failure here leaves
                // Invoke on its own fallback logger.
                Log.LogManager.Create2(xStructure.FieldCollection);
                ObroTec.Log?.WriteInfo("Initialized.");
                bLogCreatedByMyself = true;
            }
        }

        public IXPlmDocument Invoke(IXPlmDocument pInput)
        {
            try
            {
                // The fallback is created again on each call. If the logger is not running
                // afterwards, Log is set to null, so later logging is skipped instead of failing.
                if (!this.bLogCreatedByMyself)
                {
                    Log = new LogWrapper { Tag = "DBCON" };
                    CFieldCollection fields = new CFieldCollectionClass();
                    fields.AddField("UseSingletonLog", true);
                    Log.Create(fields);
                    if (Log.IsRunning)
                    {
                        ObroTec.Log?.WriteInfo("Initialized.");
                    }
                    else
                    {
                        Log = null;
                    }
                }

                // The input is checked only after the logger setup, so this failure is still
                // logged by the catch below.
                if (pInput == null) throw new Exception("Invoke - Input not set. Invoke canceled.");

                IStructure header = pInput.ParameterList.getStructure("XPlmHeader");

                if (header == null) throw new Exception("Invoke - XPlmHeader not set. Invoke canceled.");

                string name = header.FieldCollection.getItemByName2("functionmodule");

                if (string.IsNullOrWhiteSpace(name)) throw new Exception("Invoke - functionmodule not set. Invoke canceled.");

                // Only non-public instance methods declared on this class are matched, such as
                // CRUD_SQL or CRUD_RelatedExternals, and the match is case-sensitive. The method
                // is called with one IXPlmDocument argument, so a handler must take exactly that.
                MethodInfo method = this.GetType().GetMethod(name, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.DeclaredOnly);
                if (method == null) throw new Exception("Invoke - FunctionModule " + name + " not found. Invoke canceled.");

                // This only logs the action. An action not listed here logs nothing, and the
                // handler still runs.
                switch (pInput.ParameterList.getStructure("XPlmHeader").getFieldByName("CRUDAction").StringValue)
                {
                    case "CREATEDATABASE": ObroTec.Log?.WriteInfo("ActionCreateDatabase"); break;
                    case "CREATETABLE": ObroTec.Log?.WriteInfo("ActionCreateTable"); break;
                    case "CREATE": ObroTec.Log?.WriteInfo("ActionCreate"); break;
                    case "UPDATE": ObroTec.Log?.WriteInfo("ActionUpdate"); break;
                    case "DELETE": ObroTec.Log?.WriteInfo("ActionDelete"); break;
                    case "READ": ObroTec.Log?.WriteInfo("ActionRead"); break;
                    case "SQL": ObroTec.Log?.WriteInfo("ActionRAWSQL"); break;
                }
                // Reflection wraps an exception thrown inside the handler in a
                // TargetInvocationException, so the logged text and the rethrown exception carry
                // that wrapper.
                return (IXPlmDocument)method.Invoke(this, new object[] { pInput });
            }
            catch (Exception ex)
            {
                ObroTec.Log?.WriteError(ex.ToString());
                throw;
            }
        }

        private IXPlmDocument CRUD_RelatedExternals(IXPlmDocument pInput)
        {
            return this.CRUD_SQL(pInput);
        }

        /// <summary>
        /// Both header fields Database and Connection are read from XPlmHeader; Database is matched
        /// case-insensitively, but CRUDAction must match exactly.
        /// </summary>
        private IXPlmDocument CRUD_SQL(IXPlmDocument pInput)
        {
            cRecordset recordSet = null;
            try
            {
                IXPlmDocument pOutput = new CXPlmDocumentClass();
                IParameterList xinParameterList = null;
                IStructure xinHeader = null;
                // Starts as an empty collection, so a CRUDAction not handled below returns a
                // document with no result tables.
                ITableCollection pxOutputTableCollection = new CTableCollectionClass();
                IParameterList pParameterList = null;
                string database = null;
                string connection = null;

                xinParameterList = pInput.ParameterList;
                xinHeader = xinParameterList.getStructure("XPlmHeader");
                database = xinHeader.getFieldByName("Database").StringValue;
                connection = xinHeader.getFieldByName("Connection").StringValue;

                switch (database.ToUpper())
                {
                    case "ORACLE":
                        recordSet = new cRecordset(cRecordset.DBType.Oracle, connection);
                        break;
                    case "ORACLE-ODBC":
                        recordSet = new cRecordset(cRecordset.DBType.Oracle_ODBC, connection);
                        break;
                    case "MSSQL":
                        recordSet = new cRecordset(cRecordset.DBType.MSSQL, connection);
                        break;
                    case "MSSQL-ODBC":
                        recordSet = new cRecordset(cRecordset.DBType.MSSQL_ODBC, connection);
                        break;
                    case "SQLITE":
                        recordSet = new cRecordset(cRecordset.DBType.SQLite, connection);
                        break;
                    case "SQLITE-ODBC":
                        recordSet = new cRecordset(cRecordset.DBType.SQLite_ODBC, connection);
                        break;
                    case "FIREBIRD":
                        recordSet = new cRecordset(cRecordset.DBType.Firebird, connection);
                        break;
                    case "FIREBIRD-ODBC":
                        recordSet = new cRecordset(cRecordset.DBType.Firebird_ODBC, connection);
                        break;
                }

                switch (xinHeader.getFieldByName("CRUDAction").StringValue)
                {
                    case "CREATEDATABASE":
                        pxOutputTableCollection = recordSet.ActionCreateDatabase();
                        break;
                    case "CREATETABLE":
                        pxOutputTableCollection = recordSet.ActionCreateTable(xinParameterList.TableCollection);
                        break;
                    case "CREATE":
                        pxOutputTableCollection = recordSet.ActionCreate(xinParameterList.TableCollection);
                        break;
                    case "UPDATE":
                        pxOutputTableCollection = recordSet.ActionUpdate(xinParameterList.TableCollection);
                        break;
                    case "DELETE":
                        pxOutputTableCollection = recordSet.ActionDelete(xinParameterList.TableCollection);
                        break;
                    case "READ":
                        pxOutputTableCollection = recordSet.ActionRead(xinParameterList.TableCollection);
                        break;
                    case "SQL":
                        string sqlContent = xinHeader.getFieldByName("SQL_CONTENT").StringValue;
                        IStructure sqlParameters = xinParameterList.getStructure("SQL_PARAMETER");
                        // SQL_CONTENT is the statement text and the optional SQL_PARAMETER
                        // structure gives values for its @name placeholders.
                        pxOutputTableCollection = recordSet.ActionRAWSQL(sqlContent, sqlParameters);
                        // For raw SQL the result tables are also added to the input's own table
                        // collection.
                        xinParameterList.TableCollection.Add2(pxOutputTableCollection);
                        break;
                }

                // The list of statements the recordset ran is added to the input's parameters
                // before they are cloned, so it goes out with the output.
                IStructure ixExecutedSQLCommands = new CStructureClass { Name = "DBConnectorExecutedCommands" };
                ixExecutedSQLCommands.Add2(recordSet.GetExecutedSQLCommands());
                xinParameterList.StructureCollection.Add(ixExecutedSQLCommands);

                pParameterList = xinParameterList.clone();
                // The cloned parameters keep the input's structures, while their tables are
                // swapped for the action's results.
                pParameterList.TableCollection = pxOutputTableCollection;
                pOutput.ParameterList = pParameterList;
                return pOutput;
            }
            catch
            {
                throw;
            }
            finally
            {
                // Runs on success and on failure, so the database resources are released even when
                // the action throws.
                recordSet?.Close();
            }
        }

        ~ObroTec()
        {
            // Closes only a logger built by SetWelriVik; the fallback logger created in Invoke is
            // left open.
            if (this.bLogCreatedByMyself) Log?.Close();
        }

    }
}
