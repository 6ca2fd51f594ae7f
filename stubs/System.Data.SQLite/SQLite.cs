// Stand-in for System.Data.SQLite (the ADO.NET provider): the members the program calls, handed on to Mono.Data.Sqlite.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.IO;
using MDS = global::Mono.Data.Sqlite;

namespace System.Data.SQLite
{
    [Serializable]
    public sealed class SQLiteException : DbException
    {
        public int ResultCode { get; private set; }
        public override int ErrorCode { get { return ResultCode; } }

        public SQLiteException(string message) : base(message) { }
        internal SQLiteException(MDS.SqliteException inner) : base(inner.Message, inner) { ResultCode = (int)inner.ErrorCode; }

        // Runs a call into Mono.Data.Sqlite, giving its errors this provider's exception type.
        internal static T Run<T>(Func<T> call)
        {
            try { return call(); }
            catch (MDS.SqliteException ex) { throw new SQLiteException(ex); }
        }
    }

    public sealed class SQLiteConnection : DbConnection
    {
        internal readonly MDS.SqliteConnection Inner;

        public SQLiteConnection() { Inner = new MDS.SqliteConnection(); }
        public SQLiteConnection(string connectionString) { Inner = new MDS.SqliteConnection(connectionString); }

        public static string SQLiteVersion { get { return MDS.SqliteConnection.SQLiteVersion; } }

        public static void CreateFile(string databaseFileName)
        {
            File.Create(databaseFileName).Close();
        }

        public override string ConnectionString { get { return Inner.ConnectionString; } set { Inner.ConnectionString = value; } }
        public override string Database { get { return Inner.Database; } }
        public override string DataSource { get { return Inner.DataSource; } }
        public override string ServerVersion { get { return Inner.ServerVersion; } }
        public override ConnectionState State { get { return Inner.State; } }

        public override void Open()
        {
            SQLiteFunction.RegisterLoaded();
            SQLiteException.Run(() => { Inner.Open(); return 0; });
        }

        public override void Close() { Inner.Close(); }
        public override void ChangeDatabase(string databaseName) { Inner.ChangeDatabase(databaseName); }

        public new SQLiteTransaction BeginTransaction() { return (SQLiteTransaction)BeginDbTransaction(IsolationLevel.Unspecified); }

        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel)
        {
            return SQLiteException.Run(() => new SQLiteTransaction(this, isolationLevel == IsolationLevel.Unspecified ? Inner.BeginTransaction() : Inner.BeginTransaction(isolationLevel)));
        }

        public new SQLiteCommand CreateCommand() { return new SQLiteCommand(null, this); }
        protected override DbCommand CreateDbCommand() { return CreateCommand(); }

        protected override void Dispose(bool disposing)
        {
            if (disposing) Inner.Dispose();
            base.Dispose(disposing);
        }
    }

    public sealed class SQLiteTransaction : DbTransaction
    {
        readonly SQLiteConnection connection;
        internal readonly MDS.SqliteTransaction Inner;

        internal SQLiteTransaction(SQLiteConnection connection, MDS.SqliteTransaction inner)
        {
            this.connection = connection;
            Inner = inner;
        }

        public new SQLiteConnection Connection { get { return connection; } }
        protected override DbConnection DbConnection { get { return connection; } }
        public override IsolationLevel IsolationLevel { get { return Inner.IsolationLevel; } }
        public override void Commit() { SQLiteException.Run(() => { Inner.Commit(); return 0; }); }
        public override void Rollback() { SQLiteException.Run(() => { Inner.Rollback(); return 0; }); }

        protected override void Dispose(bool disposing)
        {
            if (disposing) Inner.Dispose();
            base.Dispose(disposing);
        }
    }

    public sealed class SQLiteCommand : DbCommand
    {
        readonly SQLiteParameterCollection parameters = new SQLiteParameterCollection();
        MDS.SqliteCommand inner;   // kept while the text and connection stay the same, so the statement stays prepared

        public SQLiteCommand() { CommandType = CommandType.Text; CommandTimeout = 30; }
        public SQLiteCommand(string commandText) : this() { CommandText = commandText; }
        public SQLiteCommand(string commandText, SQLiteConnection connection) : this(commandText) { Connection = connection; }

        public override string CommandText { get; set; }
        public override int CommandTimeout { get; set; }
        public override CommandType CommandType { get; set; }
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }
        public new SQLiteConnection Connection { get; set; }
        public new SQLiteTransaction Transaction { get; set; }
        public new SQLiteParameterCollection Parameters { get { return parameters; } }

        protected override DbConnection DbConnection { get { return Connection; } set { Connection = (SQLiteConnection)value; } }
        protected override DbTransaction DbTransaction { get { return Transaction; } set { Transaction = (SQLiteTransaction)value; } }
        protected override DbParameterCollection DbParameterCollection { get { return parameters; } }
        protected override DbParameter CreateDbParameter() { return new SQLiteParameter(); }

        MDS.SqliteCommand Build()
        {
            if (Connection == null) throw new InvalidOperationException("No connection associated with this command.");
            if (inner == null || inner.CommandText != CommandText || inner.Connection != Connection.Inner)
            {
                if (inner != null) inner.Dispose();
                inner = new MDS.SqliteCommand(CommandText, Connection.Inner);
            }
            inner.CommandTimeout = CommandTimeout;
            inner.Transaction = Transaction != null ? Transaction.Inner : null;
            inner.Parameters.Clear();
            foreach (SQLiteParameter p in parameters.List)
            {
                var mp = new MDS.SqliteParameter(p.ParameterName, p.Value ?? DBNull.Value) { Direction = p.Direction, SourceColumn = p.SourceColumn };
                if (p.DbTypeSet) mp.DbType = p.DbType;
                inner.Parameters.Add(mp);
            }
            return inner;
        }

        public override int ExecuteNonQuery() { return SQLiteException.Run(() => Build().ExecuteNonQuery()); }
        public override object ExecuteScalar() { return SQLiteException.Run(() => Build().ExecuteScalar()); }
        public new SQLiteDataReader ExecuteReader() { return (SQLiteDataReader)ExecuteDbDataReader(CommandBehavior.Default); }
        public new SQLiteDataReader ExecuteReader(CommandBehavior behavior) { return (SQLiteDataReader)ExecuteDbDataReader(behavior); }

        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior)
        {
            return SQLiteException.Run(() =>
            {
                MDS.SqliteCommand cmd = Build();
                inner = null;   // the reader owns this statement until it is closed
                return (DbDataReader)new SQLiteDataReader(cmd.ExecuteReader(behavior), cmd);
            });
        }

        public override void Prepare() { }
        public override void Cancel() { if (inner != null) inner.Cancel(); }

        protected override void Dispose(bool disposing)
        {
            if (disposing && inner != null) { inner.Dispose(); inner = null; }
            base.Dispose(disposing);
        }
    }

    public sealed class SQLiteParameter : DbParameter
    {
        DbType dbType = DbType.String;
        internal bool DbTypeSet;

        public SQLiteParameter() { Direction = ParameterDirection.Input; SourceVersion = DataRowVersion.Current; }
        public SQLiteParameter(string parameterName) : this() { ParameterName = parameterName; }
        public SQLiteParameter(string parameterName, object value) : this(parameterName) { Value = value; }
        public SQLiteParameter(string parameterName, DbType dbType) : this(parameterName) { DbType = dbType; }

        public override DbType DbType { get { return dbType; } set { dbType = value; DbTypeSet = true; } }
        public override void ResetDbType() { dbType = DbType.String; DbTypeSet = false; }
        public override ParameterDirection Direction { get; set; }
        public override bool IsNullable { get; set; }
        public override string ParameterName { get; set; }
        public override int Size { get; set; }
        public override string SourceColumn { get; set; }
        public override bool SourceColumnNullMapping { get; set; }
        public override DataRowVersion SourceVersion { get; set; }
        public override object Value { get; set; }
    }

    public sealed class SQLiteParameterCollection : DbParameterCollection
    {
        internal readonly List<SQLiteParameter> List = new List<SQLiteParameter>();

        public SQLiteParameter Add(SQLiteParameter parameter) { List.Add(parameter); return parameter; }
        public SQLiteParameter Add(string parameterName, DbType dbType) { return Add(new SQLiteParameter(parameterName, dbType)); }
        public SQLiteParameter AddWithValue(string parameterName, object value) { return Add(new SQLiteParameter(parameterName, value)); }

        public override int Add(object value) { List.Add((SQLiteParameter)value); return List.Count - 1; }
        public override void AddRange(Array values) { foreach (object v in values) Add(v); }
        public override void Clear() { List.Clear(); }
        public override bool Contains(object value) { return List.Contains(value as SQLiteParameter); }
        public override bool Contains(string value) { return IndexOf(value) >= 0; }
        public override void CopyTo(Array array, int index) { ((ICollection)List).CopyTo(array, index); }
        public override int Count { get { return List.Count; } }
        public override IEnumerator GetEnumerator() { return List.GetEnumerator(); }
        public override int IndexOf(object value) { return List.IndexOf(value as SQLiteParameter); }
        public override int IndexOf(string parameterName) { return List.FindIndex(p => string.Equals(p.ParameterName, parameterName, StringComparison.OrdinalIgnoreCase)); }
        public override void Insert(int index, object value) { List.Insert(index, (SQLiteParameter)value); }
        public override void Remove(object value) { List.Remove(value as SQLiteParameter); }
        public override void RemoveAt(int index) { List.RemoveAt(index); }
        public override void RemoveAt(string parameterName) { List.RemoveAt(IndexOf(parameterName)); }
        public override object SyncRoot { get { return ((ICollection)List).SyncRoot; } }
        protected override DbParameter GetParameter(int index) { return List[index]; }
        protected override DbParameter GetParameter(string parameterName) { return List[IndexOf(parameterName)]; }
        protected override void SetParameter(int index, DbParameter value) { List[index] = (SQLiteParameter)value; }
        protected override void SetParameter(string parameterName, DbParameter value) { List[IndexOf(parameterName)] = (SQLiteParameter)value; }
    }

    public sealed class SQLiteDataReader : DbDataReader
    {
        readonly MDS.SqliteDataReader r;
        readonly MDS.SqliteCommand command;

        internal SQLiteDataReader(MDS.SqliteDataReader reader, MDS.SqliteCommand command)
        {
            r = reader;
            this.command = command;
        }

        public override bool Read() { return SQLiteException.Run(() => r.Read()); }
        public override bool NextResult() { return SQLiteException.Run(() => r.NextResult()); }

        public override void Close()
        {
            r.Close();
            command.Dispose();
        }

        public override int Depth { get { return r.Depth; } }
        public override int FieldCount { get { return r.FieldCount; } }
        public override bool HasRows { get { return r.HasRows; } }
        public override bool IsClosed { get { return r.IsClosed; } }
        public override int RecordsAffected { get { return r.RecordsAffected; } }
        public override object this[int ordinal] { get { return r[ordinal]; } }
        public override object this[string name] { get { return r[name]; } }
        public override bool GetBoolean(int ordinal) { return r.GetBoolean(ordinal); }
        public override byte GetByte(int ordinal) { return r.GetByte(ordinal); }
        public override long GetBytes(int ordinal, long dataOffset, byte[] buffer, int bufferOffset, int length) { return r.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length); }
        public override char GetChar(int ordinal) { return r.GetChar(ordinal); }
        public override long GetChars(int ordinal, long dataOffset, char[] buffer, int bufferOffset, int length) { return r.GetChars(ordinal, dataOffset, buffer, bufferOffset, length); }
        public override string GetDataTypeName(int ordinal) { return r.GetDataTypeName(ordinal); }
        public override DateTime GetDateTime(int ordinal) { return r.GetDateTime(ordinal); }
        public override decimal GetDecimal(int ordinal) { return r.GetDecimal(ordinal); }
        public override double GetDouble(int ordinal) { return r.GetDouble(ordinal); }
        public override IEnumerator GetEnumerator() { return new DbEnumerator(this); }
        public override Type GetFieldType(int ordinal) { return r.GetFieldType(ordinal); }
        public override float GetFloat(int ordinal) { return r.GetFloat(ordinal); }
        public override Guid GetGuid(int ordinal) { return r.GetGuid(ordinal); }
        public override short GetInt16(int ordinal) { return r.GetInt16(ordinal); }
        public override int GetInt32(int ordinal) { return r.GetInt32(ordinal); }
        public override long GetInt64(int ordinal) { return r.GetInt64(ordinal); }
        public override string GetName(int ordinal) { return r.GetName(ordinal); }
        public override int GetOrdinal(string name) { return r.GetOrdinal(name); }
        public override DataTable GetSchemaTable() { return r.GetSchemaTable(); }
        public override string GetString(int ordinal) { return r.GetString(ordinal); }
        public override object GetValue(int ordinal) { return r.GetValue(ordinal); }
        public override int GetValues(object[] values) { return r.GetValues(values); }
        public override bool IsDBNull(int ordinal) { return r.IsDBNull(ordinal); }
    }

    public sealed class SQLiteDataAdapter : DbDataAdapter
    {
        public SQLiteDataAdapter(string commandText, SQLiteConnection connection)
        {
            SelectCommand = new SQLiteCommand(commandText, connection);
        }
    }
}
