/*
 * Holds the row returned by the GetContractSummary stored procedure through
 * ContractRepository.GetSummaryAsync, which yields null when no row exists. Amounts and project
 * counts are non-nullable, so each is zero until the row supplies a value.
 */
using System;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.BO.DataTypes;

namespace Albezo.BusinessServices.Repositories.Contract
{
    public class ContractSummaryDTO
    {
        public Guid ContractId { get; set; }

        public string ContractName { get; set; }

        public decimal ContractAmount { get; set; }

        public string ContractStatusId { get; set; }

        public string ContractStatusName { get; set; }

        public string CurrencyCode { get; set; }

        public string CurrencyName { get; set; }

        public Guid CustomerId { get; set; }

        public string CustomerName { get; set; }

        public int NumberOfActiveProjects { get; set; }

        public int NumberOfCompletedProjects { get; set; }

        public decimal TotalAmountPaid { get; set; }

        public decimal TotalBilledAmount { get; set; }
    }
}
