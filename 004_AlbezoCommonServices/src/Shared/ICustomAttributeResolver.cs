/*
 * Declares a query description with SQL text, parameters, command type, timeout, transaction,
 * buffering and result Type, and an Execute that produces a CustomAttribute.
 */
namespace Albezo.CommonServices.Shared
{
    using System.Data;
    using System;

    public interface ICustomAttributeResolver
    {
        bool Buffered { get; }

        int? CommandTimeout { get; }

        CommandType? CommandType { get; }

        string Name { get; }

        object Param { get; }

        string Sql { get; }

        IDbTransaction Transaction { get; }

        Type Type { get; }

        CustomAttribute Execute();
    }
}
