/*
 * Holds one resource demand row read by RequestRepository.GetRequestsAsync. It carries the
 * demand's period, effort figures and flags, plus the ids and names of its resource, function and
 * workgroup and of the users who created and updated it.
 */
namespace Albezo.BusinessServices.Repositories.Request
{
    using System;

    public class ResourceDemandDTO
    {
        public bool AddToCalendar { get; set; }

        public decimal ConversionToDay { get; set; }

        public string CreatedByAlternateName { get; set; }

        public Guid CreatedById { get; set; }

        public string CreatedByName { get; set; }

        public DateTime CreatedOn { get; set; }

        public decimal Days { get; set; }

        public decimal Effort { get; set; }

        public decimal EffortHours { get; set; }

        public DateTime EndDate { get; set; }

        public decimal FTE { get; set; }

        public Guid? FunctionId { get; set; }

        public string FunctionName { get; set; }

        public decimal Hours { get; set; }

        public bool IsLinkedToFundingSource { get; set; }

        /// <summary>
        /// RequestRepository matches this against RequestDTO.RequestId to attach the demand to its
        /// request.
        /// </summary>
        public Guid RequestId { get; set; }

        public string RequestNumber { get; set; }

        public string ResourceAlternateName { get; set; }

        /// <summary>
        /// Nullable, so a demand row may carry no resource, and the same holds for FunctionId and
        /// WorkgroupId.
        /// </summary>
        public Guid? ResourceId { get; set; }

        public string ResourceName { get; set; }

        public bool ResourcePlanningUpdated { get; set; }

        public bool ShowOnTimesheet { get; set; }

        public bool Softbooked { get; set; }

        public DateTime StartDate { get; set; }

        public bool UpdateAvailability { get; set; }

        public string UpdatedByAlternateName { get; set; }

        public Guid UpdatedById { get; set; }

        public string UpdatedByName { get; set; }

        /// <summary>
        /// Nullable, unlike CreatedOn and UpdatedById, so a row may carry no update time.
        /// </summary>
        public DateTime? UpdatedOn { get; set; }

        public Guid? WorkgroupId { get; set; }

        public string WorkgroupName { get; set; }

        public int WorkingDays { get; set; }
    }
}
