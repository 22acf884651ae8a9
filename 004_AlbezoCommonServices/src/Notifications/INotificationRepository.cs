namespace Albezo.CommonServices.Notifications
{
    /// <summary>
    /// Marks a repository that stores outgoing notifications (e-mail, push) for delivery.
    /// </summary>
    public interface INotificationRepository
    {
    }
}
