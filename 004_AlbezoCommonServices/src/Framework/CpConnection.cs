/*
 * Wraps another DbConnection and forwards each member to it, with one addition: every command it
 * creates gets a timeout read once from the CommandTimeOut app setting, falling back to 30. The
 * value is read in the static constructor, so a changed setting takes effect only in a new
 * process. Disposing disposes the inner connection and then drops the reference to it.
 */
using System;
using System.Configuration;
using System.Data;
using System.Data.Common;
using System.Diagnostics.CodeAnalysis;
using Albezo.CommonServices.Extensions;

namespace Albezo.CommonServices.Framework
{
    [ExcludeFromCodeCoverage]
    public class CpConnection : DbConnection
    {
        private static readonly int CommandTimeout;
        private DbConnection _connection;

        static CpConnection()
        {
            int value;
            // A missing key or a value that is not a number fails TryParse, so "abc" or no key at
            // all gives 30.
            if (!Int32.TryParse(ConfigurationManager.AppSettings["CommandTimeOut"], out value))
            {
                value = 30;
            }

            CommandTimeout = value;
        }

        public CpConnection(DbConnection connection)
        {
            // Null is rejected here so that every forwarded member can use _connection without a
            // check.
            connection.ArgumentIsNotNull(nameof(connection));
            _connection = connection;
        }

        #region properties

        public override string ConnectionString
        {
            get { return _connection.ConnectionString; }
            set { _connection.ConnectionString = value; }
        }

        public override string Database
        {
            get { return _connection.Database; }
        }

        public override string DataSource
        {
            get { return _connection.DataSource; }
        }

        public override string ServerVersion
        {
            get { return _connection.ServerVersion; }
        }

        public override ConnectionState State
        {
            get { return _connection.State; }
        }

        #endregion

        public override void ChangeDatabase(string databaseName)
        {
            _connection.ChangeDatabase(databaseName);
        }

        public override void Close()
        {
            _connection.Close();
        }

        public override void Open()
        {
            _connection.Open();
        }

        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel)
        {
            return _connection.BeginTransaction(isolationLevel);
        }

        protected override DbCommand CreateDbCommand()
        {
            // Commands come from the inner connection and belong to it; only their timeout is
            // changed here.
            var command = _connection.CreateCommand();
            command.CommandTimeout = CommandTimeout;
            return command;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && _connection != null)
            {
                _connection.Dispose();
            }

            // After disposal _connection is null, so any further member call throws a
            // NullReferenceException.
            _connection = null;

            base.Dispose(disposing);
        }
    }
}
