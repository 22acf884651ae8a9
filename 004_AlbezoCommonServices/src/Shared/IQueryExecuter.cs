/*
 * Declares a command description with SQL, parameters, command type, timeout, transaction and
 * name, plus an Execute that returns nothing.
 */
namespace Albezo.CommonServices.Shared
{
    using System.Data;

    public interface IQueryExecuter
    {
        int? CommandTimeout { get; }

        CommandType? CommandType { get; }

        string Name { get; }

        object Param { get; }

        string Sql { get; }

        IDbTransaction Transaction { get; }

        void Execute();
    }
}
