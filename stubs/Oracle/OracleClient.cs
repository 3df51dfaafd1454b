// Stand-in for Oracle.DataAccess.Client (ODP.NET, unmanaged), which is not served and has no server here.
// It carries the members that 016_ObroTec calls; opening a connection fails as it would without an Oracle client.
using System;
using System.Data;
using System.Data.Common;

namespace Oracle.DataAccess.Client
{
    public enum OracleDbType
    {
        BFile = 101, Blob = 102, Byte = 103, Char = 104, Clob = 105, Date = 106, Decimal = 107, Double = 108,
        Long = 109, LongRaw = 110, Int16 = 111, Int32 = 112, Int64 = 113, IntervalDS = 114, IntervalYM = 115,
        NClob = 116, NChar = 117, NVarchar2 = 119, Raw = 120, RefCursor = 121, Single = 122, TimeStamp = 123,
        TimeStampLTZ = 124, TimeStampTZ = 125, Varchar2 = 126, XmlType = 127, BinaryDouble = 132, BinaryFloat = 133
    }

    public class OracleConnection : DbConnection
    {
        private ConnectionState state = ConnectionState.Closed;
        public override string ConnectionString { get; set; }
        public override string Database => "";
        public override string DataSource => "";
        public override string ServerVersion => "";
        public override ConnectionState State => state;
        /// <summary>
        /// Always throws, so State never leaves Closed; ODP.NET's Open connects to the database
        /// named by the connection string.
        /// </summary>
        public override void Open()
        {
            throw new InvalidOperationException("Oracle.DataAccess stand-in: there is no Oracle client or server on this machine.");
        }
        public override void Close() { state = ConnectionState.Closed; }
        public override void ChangeDatabase(string databaseName) { }
        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel) => throw new InvalidOperationException("Connection is not open.");
        protected override DbCommand CreateDbCommand() => new OracleCommand { Connection = this };
    }

    public abstract class OracleTransaction : DbTransaction { }

    public abstract class OracleDataReader : DbDataReader { }

    public class OracleCommand : DbCommand
    {
        public bool BindByName { get; set; }
        public new OracleConnection Connection { get; set; }
        public override string CommandText { get; set; }
        public override int CommandTimeout { get; set; }
        public override CommandType CommandType { get; set; }
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }
        protected override DbConnection DbConnection { get => Connection; set => Connection = (OracleConnection)value; }
        /// <summary>
        /// Reading Parameters throws here, so even adding a parameter to a command fails; ODP.NET's
        /// command has a parameter collection before any connection is opened.
        /// </summary>
        protected override DbParameterCollection DbParameterCollection => throw NotOpen();
        protected override DbTransaction DbTransaction { get; set; }
        public override void Cancel() { }
        public override void Prepare() { }
        protected override DbParameter CreateDbParameter() => new OracleParameter();
        /// <summary>
        /// Every execute call throws whatever the connection's state, where ODP.NET runs the
        /// command text on an open connection.
        /// </summary>
        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior) => throw NotOpen();
        public override int ExecuteNonQuery() => throw NotOpen();
        public override object ExecuteScalar() => throw NotOpen();
        private static Exception NotOpen() => new InvalidOperationException("Connection is not open.");
    }

    public class OracleParameter : DbParameter
    {
        public OracleParameter() { }
        public OracleParameter(string name, OracleDbType type, ParameterDirection direction)
        {
            ParameterName = name; OracleDbType = type; Direction = direction;
        }
        public OracleDbType OracleDbType { get; set; }
        public override DbType DbType { get; set; }
        public override ParameterDirection Direction { get; set; } = ParameterDirection.Input;
        public override bool IsNullable { get; set; }
        public override string ParameterName { get; set; }
        public override int Size { get; set; }
        public override string SourceColumn { get; set; }
        public override bool SourceColumnNullMapping { get; set; }
        public override DataRowVersion SourceVersion { get; set; }
        public override object Value { get; set; }
        public override void ResetDbType() { }
    }

    public class OracleDataAdapter : DbDataAdapter
    {
        public OracleDataAdapter() { }
        public OracleDataAdapter(string selectCommandText, OracleConnection connection)
        {
            SelectCommand = new OracleCommand { CommandText = selectCommandText, Connection = connection };
        }
        public new OracleCommand SelectCommand { get => (OracleCommand)base.SelectCommand; set => base.SelectCommand = value; }
    }

    public class OracleCommandBuilder : DbCommandBuilder
    {
        public OracleCommandBuilder(OracleDataAdapter adapter) { DataAdapter = adapter; }
        protected override void ApplyParameterInfo(DbParameter parameter, DataRow row, StatementType statementType, bool whereClause) { }
        protected override string GetParameterName(int parameterOrdinal) => ":p" + parameterOrdinal;
        protected override string GetParameterName(string parameterName) => ":" + parameterName;
        protected override string GetParameterPlaceholder(int parameterOrdinal) => ":p" + parameterOrdinal;
        protected override void SetRowUpdatingHandler(DbDataAdapter adapter) { }
    }
}
