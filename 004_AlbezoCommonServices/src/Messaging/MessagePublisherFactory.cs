/*
 * Creates a new MessagePublisher on each call, so the token and WebSocket URL are built fresh from
 * the resource, session and request URI given.
 */
using System;

namespace Albezo.CommonServices.Messaging
{
    public class MessagePublisherFactory : IMessagePublisherFactory
    {
        public IMessagePublisher Get(Guid resourceId, Guid sessionId, Uri requestUri)
        {
            return new MessagePublisher(resourceId, sessionId, requestUri);
        }
    }
}
