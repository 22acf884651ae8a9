namespace Albezo.BusinessServices.Resource
{
    /// <summary>
    /// Which password a resource update changes; the web password (0) is checked against the password rules before it is stored.
    /// </summary>
    public static class LoginPasswordStatus
    {
        public const int WebPassword = 0;
    }
}
