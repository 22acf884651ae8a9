namespace Albezo.WebApi.Models.Request
{
    #region NameSpace(s) Referenced
    using System;
    #endregion NameSpace(s) Referenced

    /// <summary>
    ///  Resource Demand Model.
    /// </summary>
    public class ResourceDemandModel : BaseModel
    {
        /// <summary>
        /// Gets/Sets AddToCalendar.
        /// </summary>
        public bool AddToCalendar { get; set; }

        /// <summary>
        /// Gets/Sets EndDate.
        /// </summary>
        public DateTime EndDate { get; set; }

        /// <summary>
        /// Gets/Sets Function.
        /// </summary>
        public IdentityModel<Guid?> Function { get; set; }

        /// <summary>
        /// Gets/Sets StartDate.
        /// </summary>
        public DateTime StartDate { get; set; }

        /// <summary>
        /// Gets/Sets Softbooked.
        /// </summary>
        public bool Softbooked { get; set; }

        /// <summary>
        /// Gets/Sets ShowOnTimesheet.
        /// </summary>
        public bool ShowOnTimesheet { get; set; }

        /// <summary>
        /// Gets/Sets Resource.
        /// </summary>
        public IdentityModel<Guid?> Resource { get; set; }

        /// <summary>
        /// Gets/Sets Hours.
        /// </summary>
        public decimal Hours { get; set; }

        /// <summary>
        /// Gets/Sets FTE.
        /// </summary>
        public decimal FTE { get; set; }

        /// <summary>
        /// Gets/Sets Days.
        /// </summary>
        public decimal Days { get; set; }

        /// <summary>
        /// Gets/Sets Workgroup.
        /// </summary>
        public IdentityModel<Guid?> Workgroup { get; set; }

        /// <summary>
        /// Gets/Sets Request.
        /// </summary>
        public IdentityModel<Guid> Request { get; set; }
    }
}
