/*
 * Declares creating an email notification, returning an int, on top of INotificationRepository.
 */
namespace Albezo.CommonServices.Notifications
{
    public interface IEmailNotificationRepository : INotificationRepository
    {
        int Create(EmailNotification notification);
    }
}
