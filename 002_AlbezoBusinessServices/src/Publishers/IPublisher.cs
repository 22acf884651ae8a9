/*
 * Declares a single Publish call with an optional flag that defaults to false.
 */
namespace Albezo.BusinessServices.Publishers
{
    public interface IPublisher
    {
        void Publish(bool excludePublisher = false);
    }
}
