using System.Collections.Generic;

namespace Albezo.WebApi.Models.Expenses
{
    /// <summary>
    /// Represents Expense Tree list model.
    /// </summary>
    public class ExpenseTreeListModel : BaseModel
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="ExpenseTreeListModel" /> class
        /// </summary>
        public ExpenseTreeListModel()
        {
            // ExpenseTree starts as an empty list, but its setter is public, so a caller can
            // replace it or set it to null; code reading it should not assume it is non-null.
            ExpenseTree = new List<ExpenseTreeModel>();
        }

        /// <summary>
        /// Gets or sets ExpenseTree
        /// </summary>
        public IList<ExpenseTreeModel> ExpenseTree { get; set; }
    }
}
