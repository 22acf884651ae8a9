/*
 * Nested static classes hold invoicing-option page content keys, reached by a dotted path such as
 * PCN.Invoice.InvoicingOption.PageContentNames.Types.FixedFees. Each value equals its own name.
 */
namespace Albezo.CommonServices.BO.Globalization
{
    /// <summary>
    /// Page content keys, by name, of the invoicing option rules.
    /// </summary>
    public static class PageContentNames
    {
        public static class PCN
        {
            public static class Invoice
            {
                public static class InvoicingOption
                {
                    public static class PageContentNames
                    {
                        public static class Types
                        {
                            /// <summary>
                            /// As a const, this value is copied into calling assemblies when they
                            /// compile, so changing it requires rebuilding them.
                            /// </summary>
                            public const string FixedFees = "FixedFees";
                        }

                        public static class Fields
                        {
                            public const string Common = "Common";
                        }
                    }
                }
            }
        }
    }
}
