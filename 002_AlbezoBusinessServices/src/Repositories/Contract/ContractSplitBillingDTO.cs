/*
 * Holds one split-billing row from ContractRepository.GetSplitBillingInfoAsync, which queries by
 * MainContractId. Each row links the main contract to a split contract, along with its customer,
 * contact and Percentage.
 */
using System;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.BO.DataTypes;

namespace Albezo.BusinessServices.Repositories.Contract
{
    public class ContractSplitBillingDTO
    {
        public Guid ContactId { get; set; }

        public string ContactName { get; set; }

        public Guid CustomerId { get; set; }

        public string CustomerName { get; set; }

        public Guid MainContractId { get; set; }
        
        public string MainContractName { get; set; }

        public decimal Percentage { get; set; }

        public Guid SplitContractId { get; set; }

        public string SplitContractName { get; set; }
    }
}
