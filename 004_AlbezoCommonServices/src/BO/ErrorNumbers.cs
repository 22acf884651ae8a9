namespace Albezo.CommonServices.BO
{
    /// <summary>
    /// Error numbers the API objects set for a missing or invalid argument and for a missing
    /// database connection (no caller shows their numbers).
    /// </summary>
    public enum ErrorNumbers
    {
        InvalidParameter = -3993,
        IsNotConnectedToDB = -3994
    }
}
