
namespace Albezo.CommonServices.ProfileConfiguration.Metadata
{
    /// <summary>
    /// Holds the address metadata keys of a customer's main, billing and shipping addresses.
    /// Each property returns its own name.
    /// </summary>
    public static class AddressComponent
    {
        public static string AddressBilling { get { return "AddressBilling"; } }

        public static string AddressMain { get { return "AddressMain"; } }

        public static string AddressShipping { get { return "AddressShipping"; } }
    }
}
