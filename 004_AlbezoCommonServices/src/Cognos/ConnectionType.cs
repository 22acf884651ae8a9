namespace Albezo.CommonServices.Cognos
{
    /// <summary>
    /// Authentication method of a connection
    /// </summary>
    public enum ConnectionType
    {
        /// <summary>
        /// NT Authentication method
        /// </summary>
        NTAuthentication,

        /// <summary>
        /// SQL Authentication method
        /// </summary>
        SQLAuthentication
    }
}
