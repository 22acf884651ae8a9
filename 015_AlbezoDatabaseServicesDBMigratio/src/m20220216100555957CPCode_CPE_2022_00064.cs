/*
 * Runs five embedded SQL scripts in the listed order. Down throws NotImplementedException.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
	[Tags("CPCode")]
	[Migration(20220216100555957)]
	public class m20220216100555957CPCode_CPE_2022_00064 : Migration
	{
		#region Override public methods

		public override void Down()
		{
			throw new NotImplementedException();
		}

		/// <summary>
		/// Its version is above 20220216100158950, so FluentMigrator applies it after the Expense
		/// and InvoicedExpenses columns become NUMERIC(11, 4).
		/// </summary>
		public override void Up()
		{
			Execute.EmbeddedScript("BI_BatchGetInvoiceExpenseList.sql");
			Execute.EmbeddedScript("BI_BatchGetInvoiceProductList.sql");
			Execute.EmbeddedScript("daInvoice_SaveExpenses.sql");
			Execute.EmbeddedScript("daInvoicedExpense_GetAvailableForInvoice.sql");
			Execute.EmbeddedScript("daInvoicedExpenseEdit_GetPK.sql");
		}

		#endregion
	} //Migration Class
} //Namespace
