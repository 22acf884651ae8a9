// Stand-in for Enterprise Library's IExceptionHandler (ExceptionHandling assembly): one step of a
// policy's chain; returns the exception the next step gets.
using System;

namespace Microsoft.Practices.EnterpriseLibrary.ExceptionHandling
{
    public interface IExceptionHandler
    {
        Exception HandleException(Exception exception, Guid handlingInstanceId);
    }
}
