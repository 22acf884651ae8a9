namespace Albezo.WebApi.Models.Request
{
    /// <summary>
    ///  Request estimates model.
    /// </summary>
    public class RequestEstimatesModel : BaseModel
    {
        /// <summary>
        /// Gets/Sets ExpenseCost.
        /// </summary>
        public decimal? ExpenseCost { get; set; }

        /// <summary>
        /// Gets/Sets Hours.
        /// </summary>
        public decimal? Hours { get; set; }

        /// <summary>
        /// Gets/Sets ProductCost.
        /// </summary>
        public decimal? ProductCost { get; set; }

        /// <summary>
        /// Gets/Sets ServiceCost.
        /// </summary>
        public decimal? ServiceCost { get; set; }
    }
}
