// Stand-in for Enterprise Library's Database class (Data assembly), written from the suite's callers
// (004, 002, 006): commands, parameters and their execution over an ADO.NET provider.
// Each Execute* without a transaction runs on a connection of its own (the command's Connection is
// replaced), closed when the call ends or, for a reader, when the reader is closed. Inside a
// TransactionScope the calls of one Database share one connection per transaction, so the scope
// stays a local transaction. With a transaction, the call runs on that transaction's connection.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Transactions;

namespace Microsoft.Practices.EnterpriseLibrary.Data
{
    public abstract class Database
    {
        // Open connections of running TransactionScopes, per transaction and connection string.
        static readonly Dictionary<(Transaction, string), DbConnection> transactionConnections =
            new Dictionary<(Transaction, string), DbConnection>();

        readonly DbProviderFactory dbProviderFactory;

        protected Database(string connectionString, DbProviderFactory dbProviderFactory)
        {
            if (string.IsNullOrEmpty(connectionString)) throw new ArgumentException("The connection string is empty.", nameof(connectionString));
            ConnectionString = connectionString;
            this.dbProviderFactory = dbProviderFactory ?? throw new ArgumentNullException(nameof(dbProviderFactory));
        }

        public string ConnectionString { get; }

        /// <summary>A new connection on the connection string, not yet open.</summary>
        public virtual DbConnection CreateConnection()
        {
            DbConnection connection = dbProviderFactory.CreateConnection();
            connection.ConnectionString = ConnectionString;
            return connection;
        }

        public DbCommand GetSqlStringCommand(string query)
        {
            if (string.IsNullOrEmpty(query)) throw new ArgumentException("The query is empty.", nameof(query));
            return CreateCommand(CommandType.Text, query);
        }

        public DbCommand GetStoredProcCommand(string storedProcedureName)
        {
            if (string.IsNullOrEmpty(storedProcedureName)) throw new ArgumentException("The procedure name is empty.", nameof(storedProcedureName));
            return CreateCommand(CommandType.StoredProcedure, storedProcedureName);
        }

        DbCommand CreateCommand(CommandType commandType, string commandText)
        {
            DbCommand command = dbProviderFactory.CreateCommand();
            command.CommandType = commandType;
            command.CommandText = commandText;
            return command;
        }

        public void AddInParameter(DbCommand command, string name, DbType dbType)
        {
            AddParameter(command, name, dbType, ParameterDirection.Input, string.Empty, DataRowVersion.Default, null);
        }

        public void AddInParameter(DbCommand command, string name, DbType dbType, object value)
        {
            AddParameter(command, name, dbType, ParameterDirection.Input, string.Empty, DataRowVersion.Default, value);
        }

        public void AddOutParameter(DbCommand command, string name, DbType dbType, int size)
        {
            AddParameter(command, name, dbType, size, ParameterDirection.Output, string.Empty, DataRowVersion.Default, DBNull.Value);
        }

        public void AddParameter(DbCommand command, string name, DbType dbType, ParameterDirection direction,
            string sourceColumn, DataRowVersion sourceVersion, object value)
        {
            AddParameter(command, name, dbType, 0, direction, sourceColumn, sourceVersion, value);
        }

        void AddParameter(DbCommand command, string name, DbType dbType, int size, ParameterDirection direction,
            string sourceColumn, DataRowVersion sourceVersion, object value)
        {
            if (command == null) throw new ArgumentNullException(nameof(command));

            DbParameter parameter = command.CreateParameter();
            parameter.ParameterName = BuildParameterName(name);
            parameter.DbType = dbType;
            parameter.Direction = direction;
            // A size of zero or below leaves Size at the provider's default in this stub, unlike
            // Enterprise Library, which assigns the given size as it is, so a negative size such
            // as -1 is passed on there but dropped here.
            if (size > 0) parameter.Size = size;
            parameter.SourceColumn = sourceColumn ?? string.Empty;
            parameter.SourceVersion = sourceVersion;
            parameter.Value = value ?? DBNull.Value;
            command.Parameters.Add(parameter);
        }

        /// <summary>The value of a parameter after the command ran (output, in/out and return values).</summary>
        public object GetParameterValue(DbCommand command, string name)
        {
            if (command == null) throw new ArgumentNullException(nameof(command));
            return command.Parameters[BuildParameterName(name)].Value;
        }

        /// <summary>The parameter name as the provider writes it (SqlDatabase: with its '@').</summary>
        protected virtual string BuildParameterName(string name)
        {
            return name;
        }

        public IDataReader ExecuteReader(DbCommand command)
        {
            DbConnection connection = GetOpenConnection(out bool ownsConnection);
            try
            {
                PrepareCommand(command, connection, null);
                // A connection of its own closes with the reader.
                return command.ExecuteReader(ownsConnection ? CommandBehavior.CloseConnection : CommandBehavior.Default);
            }
            catch
            {
                if (ownsConnection) connection.Dispose();
                throw;
            }
        }

        public IDataReader ExecuteReader(DbCommand command, DbTransaction transaction)
        {
            PrepareCommand(command, transaction);
            return command.ExecuteReader();
        }

        public object ExecuteScalar(DbCommand command)
        {
            return OnOpenConnection(command, () => command.ExecuteScalar());
        }

        public int ExecuteNonQuery(DbCommand command)
        {
            return OnOpenConnection(command, () => command.ExecuteNonQuery());
        }

        public DataSet ExecuteDataSet(DbCommand command)
        {
            return OnOpenConnection(command, () => FillDataSet(command));
        }

        public DataSet ExecuteDataSet(DbCommand command, DbTransaction transaction)
        {
            PrepareCommand(command, transaction);
            return FillDataSet(command);
        }

        DataSet FillDataSet(DbCommand command)
        {
            var dataSet = new DataSet();
            using (DbDataAdapter adapter = dbProviderFactory.CreateDataAdapter())
            {
                adapter.SelectCommand = command;
                adapter.Fill(dataSet);
            }
            return dataSet;
        }

        T OnOpenConnection<T>(DbCommand command, Func<T> execute)
        {
            DbConnection connection = GetOpenConnection(out bool ownsConnection);
            try
            {
                PrepareCommand(command, connection, null);
                return execute();
            }
            finally
            {
                if (ownsConnection) connection.Dispose();
            }
        }

        static void PrepareCommand(DbCommand command, DbConnection connection, DbTransaction transaction)
        {
            if (command == null) throw new ArgumentNullException(nameof(command));
            command.Connection = connection;
            command.Transaction = transaction;
        }

        static void PrepareCommand(DbCommand command, DbTransaction transaction)
        {
            if (transaction == null) throw new ArgumentNullException(nameof(transaction));
            PrepareCommand(command, transaction.Connection, transaction);
        }

        // A new open connection (ownsConnection: the caller closes it), or, inside a TransactionScope,
        // the one this connection string already holds in that transaction (closed when it completes).
        DbConnection GetOpenConnection(out bool ownsConnection)
        {
            Transaction transaction = Transaction.Current;
            ownsConnection = transaction == null;
            if (ownsConnection)
            {
                return OpenConnection();
            }

            var key = (transaction, ConnectionString);
            lock (transactionConnections)
            {
                if (transactionConnections.TryGetValue(key, out DbConnection shared))
                {
                    return shared;
                }

                DbConnection connection = OpenConnection();
                transactionConnections.Add(key, connection);
                transaction.TransactionCompleted += (sender, e) =>
                {
                    lock (transactionConnections)
                    {
                        transactionConnections.Remove(key);
                    }
                    connection.Dispose();
                };
                return connection;
            }
        }

        DbConnection OpenConnection()
        {
            DbConnection connection = CreateConnection();
            try
            {
                connection.Open();
                return connection;
            }
            catch
            {
                connection.Dispose();
                throw;
            }
        }
    }
}
