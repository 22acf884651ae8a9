/*
 * Creates, loads and searches budget expense entities for a budget revision, using the CSLA
 * business list and data portal. GetExpenseList sends a criteria object through the data portal to
 * DataPortal_Fetch. That method runs a stored procedure and turns its flat rows into expenses with
 * nested fiscal period lists: rows of type 1 or -1 become expenses, and any other row is attached
 * to the expense whose id it carries. List-changed events are switched off while items are added
 * in bulk and switched back on afterwards. An extension method returns the broken-rules message of
 * the first expense that has any.
 */
using System;
using System.Data;
using System.Data.Common;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.Enumerations;
using Albezo.CommonServices.Extensions;
using Csla;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Budget
{
	/// <summary>
	/// Albezo.BusinessServices.Budget.ExpenseEntityList
	/// </summary>
	[Serializable]
	public class ExpenseEntityList : CPBusinessListBase<ExpenseEntityList, ExpenseEntity>
	{
		/// <summary>
		/// create a new BudgetExpense
		/// </summary>
		public ExpenseEntity NewItem(Guid budgetId, Guid budgetExpenseId, Guid revisionId, Guid fpBillingOfficeId)
		{
			// Events are suppressed around the Add so that adding the new child raises no
			// list-changed notification. They are switched back on before the item is returned.
			RaiseListChangedEvents = false;
			var item = DataPortal.CreateChild<ExpenseEntity>(new ExpenseEntity.CriteriaCreateExpenseEntity(budgetId, budgetExpenseId, revisionId, fpBillingOfficeId));
			Add(item);
			RaiseListChangedEvents = true;
			return item;
		}

		/// <summary>
		/// Returns an empty list without touching the database.
		/// </summary>
		internal static ExpenseEntityList NewList()
		{
			return new ExpenseEntityList();
		}

		/// <summary>
		/// fetches a BudgetExpenseBE list under a given budgetId from the dbase
		/// </summary>
		public static ExpenseEntityList GetExpenseList(Guid budgetId, Guid projectId, Guid revisionId, Guid billingOfficeId, Guid budgetExpenseId, bool bTotals)
		{
			// The data portal routes this criteria object to DataPortal_Fetch below.
			return DataPortal.Fetch<ExpenseEntityList>(new CriteriaGetExpense(budgetId, projectId, revisionId, billingOfficeId, budgetExpenseId, bTotals));
		}

		/// <summary>
		/// Return the budget expense item with the given id
		/// </summary>
		public ExpenseEntity FindBudgetExpense(Guid budgetExpenseId)
		{
			// Linear scan that returns the first expense with a matching id, or null when none
			// matches.
			foreach (ExpenseEntity budgetExpense in this)
			{
				if (budgetExpense.BudgetExpenseId.Equals(budgetExpenseId))
				{
					return budgetExpense;
				}
			}
			return null;
		}

		/// <summary>
		/// Return fiscal periods associated with this budget expense item
		/// </summary>
		public ExpenseFiscalPeriodEntityList FindExpensePeriodsList(Guid budgetExpenseId)
		{
			// Matches on the same id as FindBudgetExpense and returns that expense's period list,
			// or null when no expense matches.
			foreach (ExpenseEntity budgetExpense in this)
			{
				if (budgetExpense.BudgetExpenseId.Equals(budgetExpenseId))
				{
					return budgetExpense.ExpenseFiscalPeriods;
				}
			}
			return null;
		}

		/// <summary>
		/// load a collection of ExpenseEntity
		/// </summary>
		/// <param name="criteria">criteria</param>
		protected void DataPortal_Fetch(ExpenseEntityList.CriteriaGetExpense criteria)
		{
			SqlDatabase db = CPUtilities.CreateDatabase();
			// The procedure name is passed through ParseQueryForTempDb with the logged-in user and
			// the budget id. GlobalContext must hold "LoggedInUser" as a Guid string, or the Guid
			// constructor throws.
			using (DbCommand storedProcCommand = CPUtilities.GetStoredProcCommand(db, "[~BGT_LoadExpenses]".ParseQueryForTempDb(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), criteria.BudgetId, true)))
			{
				db.AddInParameter(storedProcCommand, "@BudgetId", DbType.Guid, criteria.BudgetId);
				db.AddInParameter(storedProcCommand, "@ProjectId", DbType.Guid, criteria.ProjectId);
				db.AddInParameter(storedProcCommand, "@RevisionId", DbType.Guid, criteria.RevisionId);
				db.AddInParameter(storedProcCommand, "@BillingOfficeId", DbType.Guid, criteria.BillingOfficeId);
				db.AddInParameter(storedProcCommand, "@BudgetExpenseId", DbType.Guid, criteria.BudgetExpenseId);
				// The Totals flag from the criteria is sent as @bProjectTotal.
				db.AddInParameter(storedProcCommand, "@bProjectTotal", DbType.Boolean, criteria.Totals);

				using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(storedProcCommand)))
				{
					RaiseListChangedEvents = false;
					ExpenseEntity expense = null;
					Guid expenseId = Guid.Empty;
					// Each fiscal period row must come after the expense row it belongs to.
					// Otherwise FindBudgetExpense returns null and the ExpenseFiscalPeriods access
					// throws.
					while (reader.Read())
					{
						//Type = 1 Overhead, Type = -1 Fees
						//other types are expense fiscal period rows
						if (reader.GetInt32("Type") == -1 || reader.GetInt32("Type") == 1)
						{
							// Budget and revision ids come from the criteria, not from the row.
							expense = ExpenseEntity.GetItem(reader);
							expense.BudgetId = criteria.BudgetId;
							expense.RevisionId = criteria.RevisionId;
							Add(expense);
						}
						else
						{
							// The current expense is cached, so a lookup happens only when the
							// row's id changes. For rows expense A, expense B, period A, period A,
							// period B, the first A period looks A up, the second reuses it, and
							// the B period switches to B.
							if (expense == null || !expenseId.Equals(reader.GetGuid("BudgetExpenseID")))
							{
								expenseId = reader.GetGuid("BudgetExpenseID");
								expense = FindBudgetExpense(expenseId);
								//in case of having only one expense row where fiscal period row is null
								if (expense.ExpenseFiscalPeriods == null)
								{
									expense.ExpenseFiscalPeriods = ExpenseFiscalPeriodEntityList.NewList();
								}
							}
							// Events on the child period list are suppressed for each single add.
							expense.ExpenseFiscalPeriods.RaiseListChangedEvents = false;
							expense.ExpenseFiscalPeriods.Add(ExpenseFiscalPeriodEntity.GetItem(reader));
							expense.ExpenseFiscalPeriods.RaiseListChangedEvents = true;
						}

					}
					RaiseListChangedEvents = true;
				}
			}
		}

		/// <summary>
		/// Every row becomes an expense here, with no type check and no fiscal periods attached.
		/// </summary>
		protected void Child_Fetch(CPSafeDataReader reader)
		{
			RaiseListChangedEvents = false;
			while (reader.Read())
				Add(ExpenseEntity.GetItem(reader));
			RaiseListChangedEvents = true;
		}

		/// <summary>
		/// Saving the list only saves its children through Child_Update.
		/// </summary>
		protected override void DataPortal_Update()
		{
			Child_Update();
		}

		#region Criteria

		/// <summary>
		/// Carries the six fetch arguments. They are stored through registered CSLA properties so
		/// the object can travel through the data portal.
		/// </summary>
		[Serializable()]
		protected internal class CriteriaGetExpense : CPCriteriaBase<ExpenseEntityList.CriteriaGetExpense>
		{
			internal Guid BudgetId
			{
				get { return ReadProperty(BudgetIdProperty); }
				set { LoadProperty(BudgetIdProperty, value); }
			}

			internal Guid RevisionId
			{
				get { return ReadProperty(RevisionIdProperty); }
				set { LoadProperty(RevisionIdProperty, value); }
			}

			internal Guid ProjectId
			{
				get { return ReadProperty(ProjectIdProperty); }
				set { LoadProperty(ProjectIdProperty, value); }
			}

			internal Guid BillingOfficeId
			{
				get { return ReadProperty(BillingOfficeIdProperty); }
				set { LoadProperty(BillingOfficeIdProperty, value); }
			}

			internal Guid BudgetExpenseId
			{
				get { return ReadProperty(BudgetExpenseIdProperty); }
				set { LoadProperty(BudgetExpenseIdProperty, value); }
			}

			internal bool Totals
			{
				get { return ReadProperty(TotalsProperty); }
				set { LoadProperty(TotalsProperty, value); }
			}


			/// <summary>
			/// Leaves every value at its default: Guid.Empty, and false for Totals.
			/// </summary>
			internal CriteriaGetExpense()
				: base()
			{
			}

			internal CriteriaGetExpense(Guid budgetId, Guid projectId, Guid revisionId, Guid billingOfficeId, Guid budgetExpenseId, bool bTotals)
			{
				BudgetId = budgetId;
				ProjectId = projectId;
				RevisionId = revisionId;
				BillingOfficeId = billingOfficeId;
				BudgetExpenseId = budgetExpenseId;
				Totals = bTotals;
			}

			#region " Properties "
			/// <summary>
			/// Each registered PropertyInfo backs the property of the same name above, through
			/// ReadProperty and LoadProperty.
			/// </summary>
			internal static PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(c => c.BudgetId);
			internal static PropertyInfo<Guid> RevisionIdProperty = RegisterProperty<Guid>(c => c.RevisionId);
			internal static PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);
			internal static PropertyInfo<Guid> BillingOfficeIdProperty = RegisterProperty<Guid>(c => c.BillingOfficeId);
			internal static PropertyInfo<Guid> BudgetExpenseIdProperty = RegisterProperty<Guid>(c => c.BudgetExpenseId);
			internal static PropertyInfo<bool> TotalsProperty = RegisterProperty<bool>(c => c.Totals);
			#endregion

		}

		#endregion
	}

	/// <summary>
	/// Albezo.BusinessServices.Budget.BudgetExpenseEntityListUtility
	/// </summary>
	public static class BudgetExpenseEntityListUtility
	{
		/// <summary>
		/// Stops at the first expense with broken rules and returns only its message. It returns an
		/// empty string for a null list, an empty list, or a list with no broken rules.
		/// </summary>
		public static string RenderBrokenRulesMessages(this ExpenseEntityList entityRef)
		{
			if (entityRef != null)
			{
				foreach (ExpenseEntity entity in entityRef)
				{
					var brokenRules = entity.GetAllBrokenRules();
					if (brokenRules.Count > 0)
						return CPBusinessRule.GetBrokenRulesMessage(brokenRules, false);
				}
			}

			return String.Empty;
		}
	}
}
