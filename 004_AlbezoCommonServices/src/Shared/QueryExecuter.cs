using Albezo.CommonServices.Extensions;
using static Albezo.CommonServices.Framework.ConnectionFactory;

using System.Data;

using Dapper;

namespace Albezo.CommonServices.Shared
{
    /// <summary>
    /// Holds one non-query command built by Factory; the private constructor forces all instances
    /// through Factory's argument checks.
    /// </summary>
    public class QueryExecuter : IQueryExecuter
    {
        #region Constructor(s)

        private QueryExecuter() { }

        #endregion

        #region Propert(y/ies)

        public int? CommandTimeout { get; private set; }

        public CommandType? CommandType { get; private set; }

        public string Name { get; private set; }

        public object Param { get; private set; }

        public string Sql { get; private set; }

        public IDbTransaction Transaction { get; private set; }

        #endregion

        #region Static Method(s)

        /// <summary>
        /// Name and sql must be non-empty; the other arguments stay null so Dapper's defaults
        /// apply.
        /// </summary>
        public static IQueryExecuter Factory(string name, string sql, object param = null, IDbTransaction transaction = null, int? commandTimeout = null, CommandType? commandType = null)
        {
            name.ArgumentIsNotNullOrEmpty("name");
            sql.ArgumentIsNotNullOrEmpty("sql");

            var executer = new QueryExecuter
            {
                CommandTimeout = commandTimeout,
                CommandType = commandType,
                Name = name,
                Param = param,
                Sql = sql,
                Transaction = transaction
            };

            return executer;
        }

        #endregion

        #region Publc Method(s)

        /// <summary>
        /// Opens a fresh connection per call and disposes it afterwards, so a supplied Transaction
        /// must belong to a connection that Dapper accepts for this command.
        /// </summary>
        public void Execute()
        {
            using (var connection = GetConnection())
            {
                connection.Execute(Sql, Param, Transaction, CommandTimeout, CommandType);
            }
        }

        #endregion
    }
}
