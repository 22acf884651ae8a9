using System;

namespace Albezo.CommonServices
{
    /// <summary>
    /// Signals that the caller may see nothing of what was asked for (for example a profile whose
    /// summary card the caller's metadata and feature access remove).
    /// </summary>
    [Serializable()]
    public class NotAuthorizedException : Exception
    {
        private static string _message = "Not authorized.";

        public NotAuthorizedException() :
            base(_message)
        { }

        public NotAuthorizedException(Exception inner) :
            base(_message, inner)
        { }
    }
}
