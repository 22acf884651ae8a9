using System;

namespace Albezo.BusinessServices.WebEntities.FiscalPeriods
{
    /// <summary>
    /// All members are non-nullable, so a period read without dates gets DateTime.MinValue and
    /// offsets of zero, not null.
    /// </summary>
    public class FiscalPeriodDTO
    {
        /// <summary>
        /// Gets or sets the fiscal period id.
        /// </summary>
        /// <value>
        /// The fiscal period id.
        /// </value>
        public Guid FiscalPeriodId { get; set; }

        /// <summary>
        /// Gets or sets the period.
        /// </summary>
        /// <value>
        /// The period.
        /// </value>
        public string Period { get; set; }

        /// <summary>
        /// Gets or sets the start date.
        /// </summary>
        /// <value>
        /// The start date.
        /// </value>
        public DateTime StartDate { get; set; }

        /// <summary>
        /// Gets or sets the end date.
        /// </summary>
        /// <value>
        /// The end date.
        /// </value>
        public DateTime EndDate { get; set; }
        /// <summary>
        /// Gets or sets the offset start.
        /// </summary>
        /// <value>
        /// The offset start.
        /// </value>
        public int OffsetStart { get; set; }

        /// <summary>
        /// Gets or sets the offset end.
        /// </summary>
        /// <value>
        /// The offset end.
        /// </value>
        public int OffsetEnd { get; set; }
    }
}
