/*
 * Turns a LINQ expression tree into a SQL WHERE fragment. It picks an expander by the kind of the
 * given node and hands it the node, the parent node kind, a prefix and a postfix. IsSupported
 * separately marks Guid, string and bool as the only accepted types.
 */
using System;
using System.Linq.Expressions;

namespace Albezo.CommonServices.Framework
{
    public static class ExpressionExtensions
    {
        /// <summary>
        /// Exactly three types pass; int, DateTime and nullable types such as Guid? return false.
        /// </summary>
        public static bool IsSupported(this Type type)
        {
            return type == typeof(Guid) || type == typeof(string) || type == typeof(bool);
        }

        public static string ToSqlWhere(this Expression expression, ExpressionType? parentExpressionType = null, string prefix = "", string postfix = "")
        {
            IExpressionCommand executor;

            // Each node kind maps to one expander. The logical operators and comparisons share
            // one, Not and both conversions share another, and constants, method calls, lambdas
            // and member access each get their own.
            switch (expression.NodeType)
            {
                case ExpressionType.AndAlso:
                case ExpressionType.And:
                case ExpressionType.Or:
                case ExpressionType.OrElse:
                case ExpressionType.Equal:
                case ExpressionType.NotEqual:
                case ExpressionType.GreaterThan:
                case ExpressionType.LessThan:
                case ExpressionType.LessThanOrEqual:
                case ExpressionType.GreaterThanOrEqual:
                    executor = new ExpressionExpanders.BinaryExpressionExpander();
                    break;

                case ExpressionType.Not:
                case ExpressionType.ConvertChecked:
                case ExpressionType.Convert:
                    executor = new ExpressionExpanders.UnaryExpressionExpander();
                    break;

                case ExpressionType.Constant:
                    executor = new ExpressionExpanders.ConstantExpressionExpander();
                    break;
                case ExpressionType.Call:
                    executor = new ExpressionExpanders.MethodCallExpressionExpander();
                    break;

                case ExpressionType.Lambda:
                    executor = new ExpressionExpanders.LambdaExpressionExpander();
                    break;

                case ExpressionType.MemberAccess:
                    executor = new ExpressionExpanders.MemberExpressionExpander();
                    break;

                default:
                    // Any other node kind, such as Add or Conditional, throws, and the message
                    // names the node's CLR type and kind.
                    throw new NotImplementedException($"{expression.GetType()} {expression.NodeType}");
            }

            // parentExpressionType, prefix and postfix reach the chosen expander unchanged.
            return executor.Evaluate(expression, parentExpressionType, prefix, postfix);
        }
    }
}
