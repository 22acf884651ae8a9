/*
 * Holds one service-level row that ContractRepository.GetRequestSLAAsync reads into a list for a
 * contract and the requesting resource, with Dapper matching columns to properties by name. Each
 * id travels with its display name (contract, customer, product, priority, request type, time
 * zone, creator and updater) so callers can show the row without further lookups.
 */
using Albezo.CommonServices.BO.DataTypes;
using Csla;
using System;

namespace Albezo.BusinessServices.Repositories.Contract
{
    [Serializable]
    public class ContractRequestSLADTO
    {
        public bool By24x7 { get; set; }

        public Guid ContractId { get; set; }

        public string ContractName { get; set; }

        public Guid ContractSLA { get; set; }

        public Guid CreatedById { get; set; }

        public string CreatedByName { get; set; }

        /// <summary>
        /// CreatedOn, EffectiveDate, ExpiryDate and UpdatedOn use the Csla SmartDate type rather
        /// than DateTime.
        /// </summary>
        public SmartDate CreatedOn { get; set; }

        public Guid CustomerId { get; set; }

        public string CustomerName { get; set; }

        public SmartDate EffectiveDate { get; set; }

        /// <summary>
        /// StartDay and EndDay are nullable, and StartTime and EndTime are plain strings, so a row
        /// may leave any part of its window unset.
        /// </summary>
        public int? EndDay { get; set; }

        public string EndTime { get; set; }

        public decimal? Escalation { get; set; }

        public SmartDate ExpiryDate { get; set; }

        public string License { get; set; }

        public bool Onsite { get; set; }

        public Guid? PriorityId { get; set; }

        public string PriorityName { get; set; }

        public Guid ProductId { get; set; }

        public string ProductName { get;set; }

        public string RequestTypeId { get; set; }

        public string RequestTypeName { get; set; }

        /// <summary>
        /// Resolution, Response and Escalation are nullable decimals and stay null when the row has
        /// no value for them.
        /// </summary>
        public decimal? Resolution { get; set; }

        public decimal? Response { get; set; }

        public int? StartDay { get; set; }

        public string StartTime { get; set; }

        public string TimeZoneId { get; set; }

        public string TimeZoneName { get; set; }

        public Guid? UpdatedById { get; set; }

        public string UpdatedByName { get; set; }

        public SmartDate UpdatedOn { get; set; }
    }
}
