using System.Collections.Generic;

namespace Albezo.WebApi.Models.Expenses
{
	/// <summary>
	/// Return the list of expense types.
	/// </summary>
	public class ExpenseTypesModel : BaseModel
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="ExpenseTypesModel"/> type.
		/// </summary>
		public ExpenseTypesModel()
		{
			// The list is created here and the setter is private, so callers always get a non-null
			// list to add to and can never replace it.
			ExpenseTypes = new List<ExpenseTypeModel>();
		}

		/// <summary>
		/// Gets a list of expense types.
		/// </summary>
		public IList<ExpenseTypeModel> ExpenseTypes { get; private set; }
	}
}
