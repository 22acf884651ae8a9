namespace Albezo.BusinessServices.Login
{
    /// <summary>
    /// Who signs in: a resource (user) or a contact (guest).
    /// </summary>
    public enum LoginType
    {
        Resource,
        Contact
    }
}
