/*
 * Declares Create from event info of type T, which is contravariant, returning an int.
 */
namespace Albezo.CommonServices.Notifications
{
    public interface IEventBasedPushNotification<in T> where T : EventInfoBase
    {
        int Create(T eventInfo);
    }
}
