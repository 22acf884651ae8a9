/*
 * Carries a request's id and number with id and name pairs for billing type, priority, status and
 * type. The billing type and priority ids are nullable, and the status and type ids are strings.
 */
namespace Albezo.BusinessServices.Repositories.Request
{
    using System;

    public class RequestSummaryDTO
    {
        public int? BillingTypeId { get; set; }

        public string BillingTypeName { get; set; }

        public Guid? PriorityId { get; set; }

        public string PriorityName { get; set; }

        public Guid RequestId { get; set; }

        public string RequestNumber { get; set; }

        public string StatusId { get; set; }

        public string StatusName { get; set; }

        public string TypeId { get; set; }

        public string TypeName { get; set; }
    }
}
