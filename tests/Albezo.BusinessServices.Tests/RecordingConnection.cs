/*
 * Stands in for SQL Server in repository tests. The provider hands out RecordingConnections that
 * start open. Their commands append a RecordedCommand to the provider's shared Commands list on
 * every execute, capturing the text, command type, parameter names and parameter values. Readers
 * answer with eight empty result sets of the same shape. UnboundVariables then scans a recorded
 * text for @variables that are neither declared in it nor passed as parameters. Ambient
 * TransactionScope objects are real, but a connection-level transaction is refused.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq;
using System.Text.RegularExpressions;
using System.Transactions;
using Albezo.CommonServices.Framework;

namespace Albezo.BusinessServices.Tests
{
    /// <summary>
    /// A connection provider for the repositories in place of SQL Server: each command is recorded with its
    /// parameters and answers with empty result sets, so a test sees what a repository hands the database.
    /// </summary>
    internal sealed class RecordingConnectionProvider : IConnectionProvider
    {
        /// <summary>
        /// Shared by every connection and command from this provider, in order of execution, and
        /// never cleared.
        /// </summary>
        public List<RecordedCommand> Commands { get; } = new List<RecordedCommand>();

        public TransactionScope CreateTransactionScope(TransactionScopeOption transactionScopeOption = TransactionScopeOption.Required,
            TransactionScopeAsyncFlowOption transactionScopeAsyncFlowOption = TransactionScopeAsyncFlowOption.Suppress)
        {
            // A real System.Transactions scope with the caller's options; the defaults are
            // Required with async flow suppressed.
            return new TransactionScope(transactionScopeOption, transactionScopeAsyncFlowOption);
        }

        public IDbConnection GetConnection() => new RecordingConnection(this);

        /// <summary>
        /// The @names a command's text reads that it neither declares nor receives as parameters.
        /// </summary>
        public static IEnumerable<string> UnboundVariables(RecordedCommand command)
        {
            // Line comments and single-quoted literals are removed first so an @ inside them is
            // not counted; 'O''K' goes as the two literals 'O' and 'K'.
            var text = Regex.Replace(command.Text, @"--[^\n]*|'[^']*'", string.Empty);
            // Declared names are those after DECLARE plus later names in a comma list followed by
            // one of the listed types, so "DECLARE @a INT, @b BIT" yields @a and @b.
            var declared = new HashSet<string>(
                Regex.Matches(text, @"DECLARE\s+(@\w+)", RegexOptions.IgnoreCase).Cast<Match>().Select(m => m.Groups[1].Value)
                    .Concat(Regex.Matches(text, @",\s*(@\w+)\s+(?:UNIQUEIDENTIFIER|INT|BIT|DATE|DATETIME|N?VARCHAR|DECIMAL|TABLE|TINYINT)", RegexOptions.IgnoreCase).Cast<Match>().Select(m => m.Groups[1].Value)),
                StringComparer.OrdinalIgnoreCase);
            // The lookbehind skips @@ROWCOUNT-style names and an @ inside a word; parameters are
            // matched without their @ and ignoring case.
            return Regex.Matches(text, @"(?<![@\w])@\w+").Cast<Match>().Select(m => m.Value).Distinct(StringComparer.OrdinalIgnoreCase)
                .Where(v => !declared.Contains(v) && !command.Parameters.Contains(v.Substring(1), StringComparer.OrdinalIgnoreCase));
        }
    }

    /// <summary>
    /// Parameters keeps names without the leading @ in the order added, and Values maps the same
    /// names to their values ignoring case.
    /// </summary>
    internal sealed class RecordedCommand
    {
        public string Text { get; set; }

        public CommandType Type { get; set; }

        public IList<string> Parameters { get; set; }

        public IDictionary<string, object> Values { get; set; }
    }

    internal sealed class RecordingConnection : DbConnection
    {
        private readonly RecordingConnectionProvider _provider;
        /// <summary>
        /// Starts open, so a command executes whether or not Open was called; Open and Close only
        /// flip this flag.
        /// </summary>
        private ConnectionState _state = ConnectionState.Open;

        public RecordingConnection(RecordingConnectionProvider provider) => _provider = provider;

        public override string ConnectionString { get; set; } = string.Empty;

        public override string Database => "Albezo";

        public override string DataSource => "recording";

        public override string ServerVersion => "13.0";

        public override ConnectionState State => _state;

        public override void ChangeDatabase(string databaseName)
        {
        }

        public override void Close() => _state = ConnectionState.Closed;

        public override void Open() => _state = ConnectionState.Open;

        /// <summary>
        /// Only ambient TransactionScope transactions can be used; a local transaction throws.
        /// </summary>
        protected override DbTransaction BeginDbTransaction(System.Data.IsolationLevel isolationLevel) => throw new NotSupportedException();

        /// <summary>
        /// Each command carries the provider so its executions land in the shared list.
        /// </summary>
        protected override DbCommand CreateDbCommand() => new RecordingCommand(_provider) { Connection = this };
    }

    internal sealed class RecordingCommand : DbCommand
    {
        private readonly RecordingConnectionProvider _provider;
        /// <summary>
        /// A SqlCommand kept only for its parameter collection, so parameters behave as SqlClient's
        /// and Record can cast them to SqlParameter.
        /// </summary>
        private readonly SqlCommand _parameters = new SqlCommand();

        public RecordingCommand(RecordingConnectionProvider provider) => _provider = provider;

        public override string CommandText { get; set; }

        public override int CommandTimeout { get; set; }

        public override CommandType CommandType { get; set; }

        public override bool DesignTimeVisible { get; set; }

        public override UpdateRowSource UpdatedRowSource { get; set; }

        protected override DbConnection DbConnection { get; set; }

        protected override DbParameterCollection DbParameterCollection => _parameters.Parameters;

        protected override DbTransaction DbTransaction { get; set; }

        public override void Cancel()
        {
        }

        /// <summary>
        /// Records the command and reports zero rows affected.
        /// </summary>
        public override int ExecuteNonQuery()
        {
            Record();
            return 0;
        }

        public override object ExecuteScalar()
        {
            Record();
            // A scalar read always gets null.
            return null;
        }

        public override void Prepare()
        {
        }

        protected override DbParameter CreateDbParameter() => new SqlParameter();

        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior)
        {
            Record();
            var table = new DataTable();
            // Columns enough for the repositories' multi-mapped reads to find where each type starts.
            foreach (var column in new[] { "EntityId", "Id", "AttachmentId" })
            {
                table.Columns.Add(column, typeof(Guid));
            }

            // Eight result sets of the same empty three-column table, so a reader moving on with
            // NextResult finds one each time up to eight; Clone copies only the schema.
            return new DataTableReader(new[] { table, table.Clone(), table.Clone(), table.Clone(), table.Clone(), table.Clone(), table.Clone(), table.Clone() });
        }

        private void Record()
        {
            var parameters = _parameters.Parameters.Cast<SqlParameter>().ToList();
            // Names are keyed after trimming @ and ignoring case, so two parameters differing only
            // by @ or case make ToDictionary throw.
            _provider.Commands.Add(new RecordedCommand
            {
                Text = CommandText,
                Type = CommandType,
                Parameters = parameters.Select(p => p.ParameterName.TrimStart('@')).ToList(),
                Values = parameters.ToDictionary(p => p.ParameterName.TrimStart('@'), p => p.Value, StringComparer.OrdinalIgnoreCase)
            });
        }
    }
}
