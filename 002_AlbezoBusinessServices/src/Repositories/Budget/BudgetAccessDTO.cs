using System;

namespace Albezo.BusinessServices.Repositories.Budget
{
    ///<summary>
    /// Class to represent a business object.
    ///</summary> 
    ///<remarks>AlbezoCodeGen, Version=14.0</remarks>
    public class BudgetAccessDTO 
    {
        /// <summary>
        /// Resource granted explicit view or edit rights on the budget, listed by resource name.
        /// </summary>
        public Guid BudgetId { get; set; }
        public Guid ResourceId { get; set; }
        public string Name { get; set; }
        public bool AllowEditTo { get; set; }
        public bool AllowViewTo { get; set; }
    }
}
