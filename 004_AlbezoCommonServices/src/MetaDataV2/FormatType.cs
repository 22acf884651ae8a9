/*
 * Enumerates value format kinds with fixed values; Native is zero, so it is the default.
 */
namespace Albezo.CommonServices.MetaDataV2
{
    public enum FormatType
    {
        Native = 0,

        Code = 1,

        Text = 2,

        Number = 3,

        Date = 4,

        Boolean = 5
    }
}
