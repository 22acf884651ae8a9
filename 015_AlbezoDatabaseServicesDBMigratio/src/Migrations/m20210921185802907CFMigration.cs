/*
 * Runs nine embedded SQL scripts in the listed order as one CPCode-tagged migration. Down throws,
 * so migrating down past it fails.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.Migrations
{
	// To read more about Fluent Migrator, visit https://fluentmigrator.github.io/articles/index.html
	[Tags("CPCode")]
	[Migration(20210921185802907)]
	public class m20210921185802907CFMigration : FluentMigrator.Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// These three UpdateUDFCalculationField scripts also run in the earlier migration
			// 20210727170431100. Each pair uses one embedded resource, so a fresh database runs
			// the current file twice, once in each version.
			Execute.EmbeddedScript("UpdateUDFCalculationField_Budget.sql");
			Execute.EmbeddedScript("UpdateUDFCalculationField_Engagement.sql");
			Execute.EmbeddedScript("UpdateUDFCalculationField_Project.sql");
			Execute.EmbeddedScript("GetManageResourcesNodes.sql");
			Execute.EmbeddedScript("GetResourceGroupList.sql");
			Execute.EmbeddedScript("PreferredTaskResource.sql");
			Execute.EmbeddedScript("GetResourcesList.sql");
			Execute.EmbeddedScript("ProjectTeamResource.sql");
			Execute.EmbeddedScript("FT_FindInvoiceExchangeRate.sql");
		}
	}
}
