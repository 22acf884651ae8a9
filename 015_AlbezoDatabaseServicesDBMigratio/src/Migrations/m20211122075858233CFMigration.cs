/*
 * Applies twelve embedded SQL scripts, from BudgetResourceDemand.sql through
 * GetClientPortalWFReminder.sql, in the listed order within one CPCode-tagged migration. Down
 * throws NotImplementedException, so this version only moves forward.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.Migrations
{
	// To read more about Fluent Migrator, visit https://fluentmigrator.github.io/articles/index.html
	[Tags("CPCode")]
	[Migration(20211122075858233)]
	public class m20211122075858233CFMigration : FluentMigrator.Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			Execute.EmbeddedScript("BudgetResourceDemand.sql");
			Execute.EmbeddedScript("TIUD_BudgetResourceDemand.sql");
			Execute.EmbeddedScript("~BGT_SaveBudgetRevisionItems.sql");
			Execute.EmbeddedScript("BU_SaveDailyEffort.sql");
			Execute.EmbeddedScript("BGT_DeleteRevision.sql");
			Execute.EmbeddedScript("EVR_CPTables.sql");
			Execute.EmbeddedScript("EVR_CalculateProjectCosts.sql");
			Execute.EmbeddedScript("EVR_BudgetCost.sql");
			// Each string must match the embedded resource's file name, including TUID here and
			// the tilde prefix above. If a SQL file is renamed, its string here has to change too.
			Execute.EmbeddedScript("TUID_FinAnnSummaryDailyRangeDeltaCalc.sql");
			Execute.EmbeddedScript("FinAnnSummary.sql");
			Execute.EmbeddedScript("ProcessNonWorkingDays.sql");
			Execute.EmbeddedScript("GetClientPortalWFReminder.sql");
		}
	}
}
