/*
 * Defines the contract that each database connector fulfils and that cRecordset calls into. It
 * covers cursor navigation over a result, SQL execution, schema and column-type queries, builders
 * for SQL fragments and WHERE parts, transaction commit and rollback, and the Action methods that
 * work on table collections. The interface is internal, so code outside this assembly reaches a
 * connector only through cRecordset.
 */
using System;
using System.Collections.Generic;
using System.Data;

namespace ObroTec
{
    internal interface ciRecordset
    {
        bool Open(string ptSQL);
        void GetDataSet(ref DataSet pdsCurrentDataSet);
        string ExecuteScalar(string ptSQL);
        int ExecuteNonQuery(string ptSQL);
        /// <summary>
        /// This overload also takes a list of objects by ref, so the implementation can fill it or
        /// replace the caller's list.
        /// </summary>
        int ExecuteNonQuery(string ptSQL, ref System.Collections.Generic.List<System.Object> pOutputParamList);

        bool Close(ref string ptFehlerText);
        bool Close();
        bool Read();
        DataRow Row { get; }
        long Recordcount { get; }
        string ConnectionString { get; set; }
        long AbsolutePosition { get; }
        bool Eof { get; }
        void MoveNext();
        void MoveFirst();
        void MoveLast();
        void MovePrevious();
        void GetDBSchema(ref System.Data.DataTable pDt, System.String ptTabellenName);
        string GetSQLStatementValue(DataTable pDt, string pColumnName, System.String value);
        string GetSQLWhereConditionValue(DataTable pDt, XPlmComDataTypes.CField pColumn);
        string GetSQLWhereOperator(XPlmComDataTypes.CField pColumn);
        bool IsNumericColumn(DataTable pDt, string pColumnName);
        bool IsStringColumn(DataTable pDt, string pColumnName);
        bool IsBooleanColumn(DataTable pDt, string pColumnName);
        bool IsDateColumn(DataTable pDt, string pColumnName);
        bool IsAutoincrementalColumn(DataTable pDt, string pColumnName);
        XPlmComDataTypes.IFieldCollection GetAutoincrementalColumns(DataTable pDt);
        bool IsPrimaryKeyColumn(DataTable pDt, string pColumnName);
        void Dispose();
        bool IsDBException(ref Exception ex);
        // Metadata
        string ConnectionStringMasked { get; }

        long GetSID();

        XPlmComDataTypes.IFieldCollection GetExecutedSQLCommands();
        XPlmComDataTypes.IFieldCollection AddExecutedSQLCommand(string pSQLCommand);

        /// <summary>
        /// cRecordset calls DoDbTransactionCommit after each Action except ActionRead, and calls
        /// DoDbTransactionRollback from the catch blocks of those same Actions.
        /// </summary>
        void DoDbTransactionCommit();

        void DoDbTransactionRollback();

        string GenerateSQLSelectCommand(string strSQLPartSelect, string strSQLPartFrom, string strSQLPartWhere, string strSQLPartOrderBy, string strSQLPartOffset, string strSQLPartFetch);

        XPlmComDataTypes.ITableCollection ActionCreateDatabase();

        XPlmComDataTypes.ITableCollection ActionCreateTable(XPlmComDataTypes.ITableCollection piFenratraTableCollection);

        XPlmComDataTypes.ITableCollection ActionRead(XPlmComDataTypes.ITableCollection piFenratraTableCollection);

        XPlmComDataTypes.ITableCollection ActionCreate(XPlmComDataTypes.ITableCollection piFenratraTableCollection);

        /// <summary>
        /// Besides the table-collection forms, ActionCreate, ActionUpdate and ActionDelete have
        /// lower-level overloads that take SQL text or a table name with field collections.
        /// cRecordset calls none of these overloads.
        /// </summary>
        bool ActionCreate(string ptSQL, ref int Output, ref string ptFehlerText);

        bool ActionCreate(string ptTable, ref XPlmComDataTypes.IFieldCollection pAutoincrementalKeys, ref XPlmComDataTypes.IFieldCollection pxColumnsValues, ref int Output);

        XPlmComDataTypes.ITableCollection ActionUpdate(XPlmComDataTypes.ITableCollection piFenratraTableCollection);

        bool ActionUpdate(string ptSQL, ref int Output, ref string ptFehlerText);

        bool ActionUpdate(string ptTable, XPlmComDataTypes.IFieldCollection pxColumnsValues, string ptWhereConditions, ref int Output, ref string ptFehlerText);

        XPlmComDataTypes.ITableCollection ActionDelete(XPlmComDataTypes.ITableCollection piFenratraTableCollection);

        bool ActionDelete(string ptTable, string ptWhereConditions, ref int Output, ref string ptFehlerText);

        XPlmComDataTypes.ITableCollection ActionRAWSQL(string ptSQL, XPlmComDataTypes.IStructure piFenratraStructureRAWParameters);
    }
}
