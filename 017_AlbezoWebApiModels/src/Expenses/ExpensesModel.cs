using System.Collections.Generic;

namespace Albezo.WebApi.Models.Expenses
{
    /// <summary>
    /// Represents Expenses
    /// </summary>
    public class ExpensesModel : BaseModel
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="ExpensesModel" /> class.
        /// </summary>
        public ExpensesModel()
        {
            // Expenses has a private setter, so the list is created only here and starts empty;
            // callers add to it and cannot swap it out.
            this.Expenses = new List<ExpenseModel>();
        }


        /// <summary>
        /// Gets or sets the collection of expenses.
        /// </summary>
        public IList<ExpenseModel> Expenses { get; private set; }
    }
}
