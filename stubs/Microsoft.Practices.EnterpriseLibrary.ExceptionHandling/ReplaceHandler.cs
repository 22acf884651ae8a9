// Stand-in for Enterprise Library's ReplaceHandler (ExceptionHandling assembly): a new exception of
// the configured type with the configured message, in place of the handled one (which it hides).
// "{handlingInstanceID}" in the message is replaced by the id of this handling.
using System;

namespace Microsoft.Practices.EnterpriseLibrary.ExceptionHandling
{
    public class ReplaceHandler : IExceptionHandler
    {
        readonly string exceptionMessage;
        readonly Type replaceExceptionType;

        public ReplaceHandler(string exceptionMessage, Type replaceExceptionType)
        {
            this.exceptionMessage = exceptionMessage ?? string.Empty;
            this.replaceExceptionType = replaceExceptionType ?? throw new ArgumentNullException(nameof(replaceExceptionType));
        }

        public Exception HandleException(Exception exception, Guid handlingInstanceId)
        {
            string message = exceptionMessage.Replace("{handlingInstanceID}", handlingInstanceId.ToString());
            return (Exception)Activator.CreateInstance(replaceExceptionType, message);
        }
    }
}
