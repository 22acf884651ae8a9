// Stand-in for Enterprise Library's exception policies (ExceptionHandling assembly): a named policy
// holds one entry per exception type; an exception is handled by the entry of its own type or, when
// there is none, of its nearest base type. The entry runs its handlers in order, each on the
// exception the one before returned, then applies its post-handling action.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Microsoft.Practices.EnterpriseLibrary.ExceptionHandling
{
    public class ExceptionPolicyEntry
    {
        public ExceptionPolicyEntry(Type exceptionType, PostHandlingAction postHandlingAction, IEnumerable<IExceptionHandler> handlers)
        {
            ExceptionType = exceptionType ?? throw new ArgumentNullException(nameof(exceptionType));
            PostHandlingAction = postHandlingAction;
            Handlers = handlers.ToList();
        }

        public Type ExceptionType { get; }

        public PostHandlingAction PostHandlingAction { get; }

        public IList<IExceptionHandler> Handlers { get; }

        /// <summary>Runs the handlers; returns whether to rethrow, and the exception to throw.</summary>
        public bool Handle(Exception exception, out Exception exceptionToThrow)
        {
            Guid handlingInstanceId = Guid.NewGuid();
            Exception current = exception;
            foreach (IExceptionHandler handler in Handlers)
            {
                current = handler.HandleException(current, handlingInstanceId);
            }

            switch (PostHandlingAction)
            {
                case PostHandlingAction.ThrowNewException:
                    exceptionToThrow = current;
                    return true;
                case PostHandlingAction.NotifyRethrow:
                    exceptionToThrow = null;
                    return true;
                default:
                    exceptionToThrow = null;
                    return false;
            }
        }
    }

    public class ExceptionPolicyDefinition
    {
        public ExceptionPolicyDefinition(string policyName, IEnumerable<ExceptionPolicyEntry> entries)
        {
            PolicyName = policyName;
            Entries = entries.ToList();
        }

        public string PolicyName { get; }

        public IList<ExceptionPolicyEntry> Entries { get; }

        /// <summary>Handles the exception; with no entry for its type, the caller is told to rethrow.</summary>
        public bool HandleException(Exception exception, out Exception exceptionToThrow)
        {
            for (Type type = exception.GetType(); type != null; type = type.BaseType)
            {
                ExceptionPolicyEntry entry = Entries.FirstOrDefault(e => e.ExceptionType == type);
                if (entry != null)
                {
                    return entry.Handle(exception, out exceptionToThrow);
                }
            }

            exceptionToThrow = null;
            return true;
        }
    }
}
