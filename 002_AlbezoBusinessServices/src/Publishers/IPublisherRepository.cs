namespace Albezo.CommonServices.Messaging
{
    /// <summary>
    /// A repository that a publisher reads its listeners from; PublisherFactory picks the publisher
    /// by the repository's own interface.
    /// </summary>
    public interface IPublisherRepository
    {
    }
}
