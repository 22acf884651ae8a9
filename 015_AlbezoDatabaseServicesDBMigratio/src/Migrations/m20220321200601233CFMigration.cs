/*
 * Applies fifteen embedded SQL scripts, from BU_GetActFsServices.sql through
 * daInvoicedExpenseEdit_GetPK.sql, as one CPCode-tagged FluentMigrator migration in the listed
 * order. Down throws, so the runner cannot take the database below this version.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.Migrations
{
	// To read more about Fluent Migrator, visit https://fluentmigrator.github.io/articles/index.html
	[Tags("CPCode")]
	[Migration(20220321200601233)]
	public class m20220321200601233CFMigration : FluentMigrator.Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			Execute.EmbeddedScript("BU_GetActFsServices.sql");
			Execute.EmbeddedScript("BU_ReplacePastWithActuals.sql");
			Execute.EmbeddedScript("FinAnnSummary_ToDateTwo.sql");
			Execute.EmbeddedScript("ExpenseReportStatusHistory.sql");
			Execute.EmbeddedScript("PND_WorkingDaysConversionDay.sql");
			Execute.EmbeddedScript("GetProjectFiscalData.sql");
			Execute.EmbeddedScript("Tr_PND_TaskAssignment.sql");
			Execute.EmbeddedScript("CSLA_Task_SaveTasks.sql");
			// The two tilde-prefixed resources run back to back, and their names are used exactly
			// as written when the embedded resource is looked up.
			Execute.EmbeddedScript("~PPW_CalculateEffortDistributionAfterReplace.sql");
			Execute.EmbeddedScript("~PPW_ReplacePlannedWithActuals.sql");
			Execute.EmbeddedScript("BI_BatchGetInvoiceExpenseList.sql");
			Execute.EmbeddedScript("BI_BatchGetInvoiceProductList.sql");
			Execute.EmbeddedScript("daInvoice_SaveExpenses.sql");
			Execute.EmbeddedScript("daInvoicedExpense_GetAvailableForInvoice.sql");
			Execute.EmbeddedScript("daInvoicedExpenseEdit_GetPK.sql");
		}
	}
}
