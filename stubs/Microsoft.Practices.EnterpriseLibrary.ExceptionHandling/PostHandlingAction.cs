// Stand-in for Enterprise Library's PostHandlingAction (ExceptionHandling assembly): what
// HandleException does once a policy's handlers ran.
namespace Microsoft.Practices.EnterpriseLibrary.ExceptionHandling
{
    public enum PostHandlingAction
    {
        /// <summary>HandleException returns false: the caller need not rethrow.</summary>
        None,

        /// <summary>HandleException returns true: the caller should rethrow the original exception.</summary>
        NotifyRethrow,

        /// <summary>HandleException throws the exception the handlers returned (wrapped or replaced).</summary>
        ThrowNewException,
    }
}
