using System.Collections.Generic;

namespace Albezo.CommonServices.Messaging
{
    /// <summary>
    /// A publisher for messages.
    /// </summary>
    public interface IMessagePublisher
    {
        /// <summary>
        /// Publishes a message to specific SignalR groups of a hub that invokes a specific method.
        /// </summary>
        /// <typeparam name="T">The type of the message object.</typeparam>
        /// <param name="hub">The name of the hub.</param>
        /// <param name="method">The name of the client method.</param>
        /// <param name="groups">The names of the groups.</param>
        /// <param name="message">The message to publish.</param>
        void Publish<T>(string hub, string method, IList<string> groups, T message) where T : class;

        /// <summary>
        /// Publishes a message a hub that invokes a specific method.
        /// </summary>
        /// <typeparam name="T">The type of the message object.</typeparam>
        /// <param name="hub">The name of the hub.</param>
        /// <param name="method">The name of the client method.</param>
        /// <param name="message">The message to publish.</param>
        void Publish<T>(string hub, string method, T message) where T : class;
    }
}
