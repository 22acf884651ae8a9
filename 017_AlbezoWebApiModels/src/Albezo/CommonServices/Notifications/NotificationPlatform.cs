namespace Albezo.CommonServices.Notifications
{
    /// <summary>
    /// Push platform of a subscription, stored as a number in PushSubscriptionRegistration. The
    /// Amazon provider looks up ToString().ToUpper() among the platform words of its enabled
    /// applications. No caller names a value.
    /// </summary>
    public enum NotificationPlatform
    {
    }
}
