/*
 * Pairs a resource Guid with its name for ProjectFinanceCardDTO.ExpenseResources.
 */
using System;
namespace Albezo.BusinessServices.Repositories.Project
{
    public class ProjectExpenseResourceDTO
    {
        public Guid ResourceId { get; set; }
        public string ResourceName { get; set; }
    }
}
