/*
 * Declares rendering an expression tree to a string, with optional parent node type, prefix and
 * postfix.
 */
using System.Data.SqlClient;

using System.Linq.Expressions;
 

namespace Albezo.CommonServices.Framework
{
    public interface IExpressionCommand
    {
        string Evaluate(Expression expression, ExpressionType? parentExpressionType = default(ExpressionType?), string prefix = "", string postfix = "");
    }
}
