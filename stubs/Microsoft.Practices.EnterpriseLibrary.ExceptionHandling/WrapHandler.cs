// Stand-in for Enterprise Library's WrapHandler (ExceptionHandling assembly): a new exception of the
// configured type, with the configured message and the handled exception as its inner exception.
// "{handlingInstanceID}" in the message is replaced by the id of this handling.
using System;

namespace Microsoft.Practices.EnterpriseLibrary.ExceptionHandling
{
    public class WrapHandler : IExceptionHandler
    {
        readonly string exceptionMessage;
        readonly Type wrapExceptionType;

        public WrapHandler(string exceptionMessage, Type wrapExceptionType)
        {
            this.exceptionMessage = exceptionMessage ?? string.Empty;
            this.wrapExceptionType = wrapExceptionType ?? throw new ArgumentNullException(nameof(wrapExceptionType));
        }

        public Exception HandleException(Exception exception, Guid handlingInstanceId)
        {
            string message = exceptionMessage.Replace("{handlingInstanceID}", handlingInstanceId.ToString());
            return (Exception)Activator.CreateInstance(wrapExceptionType, message, exception);
        }
    }
}
