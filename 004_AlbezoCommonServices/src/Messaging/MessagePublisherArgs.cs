/*
 * Empty abstract base; its protected constructor lets only derived types create instances.
 */
namespace Albezo.CommonServices.Messaging
{
    public abstract class MessagePublisherArgs
    {
        protected MessagePublisherArgs()
        {
        }
    }
}
