namespace Albezo.BusinessServices.Budget
{
    /// <summary>
    /// Enumerations of the budget items.
    /// </summary>
    public static class Enums
    {
        /// <summary>
        /// The item a budget milestone belongs to; a milestone's Type holds the member's name.
        /// </summary>
        public enum MilestoneType
        {
            FixedFee,
            Product
        }
    }
}
