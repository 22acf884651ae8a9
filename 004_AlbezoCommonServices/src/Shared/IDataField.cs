namespace Albezo.CommonServices.Shared
{
    /// <summary>
    /// Boxed value for a tracked field.
    /// </summary>
    public interface IDataField
    {
        /// <summary>
        /// base value for references and properties
        /// </summary>
        object Value { get; set; }
    }
}
