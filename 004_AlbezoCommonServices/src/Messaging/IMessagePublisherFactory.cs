using System;

namespace Albezo.CommonServices.Messaging
{
    /// <summary>
    /// A factory for message publishers.
    /// </summary>
    public interface IMessagePublisherFactory
    {
        /// <summary>
        /// Gets a message publisher for a resource session.
        /// </summary>
        /// <param name="resourceId">The resource identifier.</param>
        /// <param name="sessionId">The session identifier.</param>
        /// <param name="requestUri">The request URI.</param>
        /// <returns>The message publisher.</returns>
        IMessagePublisher Get(Guid resourceId, Guid sessionId, Uri requestUri);
    }
}
