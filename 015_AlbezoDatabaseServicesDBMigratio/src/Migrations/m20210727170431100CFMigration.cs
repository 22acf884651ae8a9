/*
 * Runs a fixed sequence of embedded SQL scripts in one FluentMigrator migration, executes the
 * DBM_SetupScheduledJob procedure, and then runs three more scripts. Up only records each step,
 * and the runner executes them in the listed order, so any script that needs an earlier one must
 * keep its position.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.Migrations
{
	// To read more about Fluent Migrator, visit https://fluentmigrator.github.io/articles/index.html
	[Tags("CPCode")]
	[Migration(20210727170431100)]
	public class m20210727170431100CFMigration : FluentMigrator.Migration
	{
		/// <summary>
		/// Throws, so the runner cannot migrate down past this version.
		/// </summary>
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// The Budget, Engagement and Project UpdateUDFCalculationField scripts run again in
			// migration 20210921185802907, and TransferTimeExpenses.sql runs again in
			// 20220927173333003's neighbour 20220927104318467. Each pair names the same embedded
			// resource, so on a fresh database both versions run that file's current content.
			Execute.EmbeddedScript("UpdateUDFCalculationField_Budget.sql");
			Execute.EmbeddedScript("UpdateUDFCalculationField_BudgetExpense.sql");
			Execute.EmbeddedScript("UpdateUDFCalculationField_BudgetFixedFee.sql");
			Execute.EmbeddedScript("UpdateUDFCalculationField_BudgetProduct.sql");
			Execute.EmbeddedScript("UpdateUDFCalculationField_BudgetService.sql");
			Execute.EmbeddedScript("UpdateUDFCalculationField_Customer.sql");
			Execute.EmbeddedScript("UpdateUDFCalculationField_Engagement.sql");
			Execute.EmbeddedScript("UpdateUDFCalculationField_Expense.sql");
			Execute.EmbeddedScript("UpdateUDFCalculationField_ExpenseReport.sql");
			Execute.EmbeddedScript("UpdateUDFCalculationField_FundingSource.sql");
			Execute.EmbeddedScript("UpdateUDFCalculationField_Opportunity.sql");
			Execute.EmbeddedScript("UpdateUDFCalculationField_Product.sql");
			Execute.EmbeddedScript("UpdateUDFCalculationField_Project.sql");
			Execute.EmbeddedScript("UpdateUDFCalculationField_Request.sql");
			Execute.EmbeddedScript("UpdateUDFCalculationField_Resource.sql");
			Execute.EmbeddedScript("UpdateUDFCalculationField_ResourceRequest.sql");
			Execute.EmbeddedScript("UpdateUDFCalculationField_Task.sql");
			Execute.EmbeddedScript("UpdateUDFCalculationField.sql");
			Execute.EmbeddedScript("TransferTimeExpenses.sql");
			Execute.EmbeddedScript("TIUD_Tasks.sql");
			Execute.EmbeddedScript("TIUD_TaskAssignment.sql");
			Execute.EmbeddedScript("DBM_SetupScheduledJob.sql");
			Execute.EmbeddedScript("COM_AddTime.sql");
            // Must stay below DBM_SetupScheduledJob.sql, so that script has been applied before
            // this EXEC runs the procedure of the same name.
            Execute.Sql("EXEC DBM_SetupScheduledJob");
			Execute.EmbeddedScript("DS_Resource.SQL");
			Execute.EmbeddedScript("BI_BatchGetInvoiceSupportList.sql");
			Execute.EmbeddedScript("BI_BatchGetInvoiceTimeList.sql");

        }

    }
}
