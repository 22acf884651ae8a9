/*
 * Describes one project in a resource's project history, with project, customer and status ids and
 * names, billing role, function, industry and project type, currency, billable flag, project value
 * and last activity time.
 */
using System;

namespace Albezo.BusinessServices.WebEntities.Resource
{
   public class ResourceProjectHistoryDTO
    {
        public bool Billable { get; set; }

        /// <summary>
        /// Billing role, function, industry type and project type ids are nullable, so a project
        /// may lack any of them. Each id has a matching name field beside it.
        /// </summary>
        public Guid? BillingRoleId { get; set; }

        public string BillingRoleName { get; set; }

        public string CurrencyId { get; set; }

        public string CurrencyName { get; set; }

        public Guid CustomerId { get; set; }

        public string CustomerName { get; set; }

        public Guid? FunctionId { get; set; }

        public string FunctionName { get; set; }

        public Guid? IndustryTypeId { get; set; }

        public string IndustryTypeName { get; set; }

        public DateTime LastActivity { get; set; }

        public Guid ProjectId { get; set; }

        public string ProjectName { get; set; }

        public string ProjectStatusId { get; set; }

        public string ProjectStatusName { get; set; }

        public Guid? ProjectTypeId { get; set; }

        public string ProjectTypeName { get; set; }

        public decimal ProjectValue { get; set; }
    }
}
