/*
 * Declares a generic factory that builds an IPublisher from a message publisher factory, a
 * repository, resource and session identifiers, a request URI and a class-typed argument object.
 */
using Albezo.CommonServices.Messaging;
using System;

namespace Albezo.BusinessServices.Publishers
{
    public interface IPublisherFactory
    {
        IPublisher Get<T>(IMessagePublisherFactory factory, IPublisherRepository repository, Guid resourceId, Guid sessionId, Uri requestUri, T arguments) where T : class;
    }
}
