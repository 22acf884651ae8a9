/*
 * Runs ten embedded SQL scripts in the listed order within one migration tagged CPCode. Down
 * throws NotImplementedException, so this version can only be applied, not reverted.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.Migrations
{
	// To read more about Fluent Migrator, visit https://fluentmigrator.github.io/articles/index.html
	[Tags("CPCode")]
	[Migration(20220422111116063)]
	public class m20220422111116063CFMigration : FluentMigrator.Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			Execute.EmbeddedScript("~PPW_LoadAssignments.sql");
			Execute.EmbeddedScript("~PPW_RollupProject.sql");
			Execute.EmbeddedScript("UpdateProjectTeamDemand.sql");
			Execute.EmbeddedScript("SaveProjectTeamDailyDistribution.sql");
			Execute.EmbeddedScript("SaveProjectTeam.sql");
			Execute.EmbeddedScript("DeleteProject.sql");
			Execute.EmbeddedScript("GetContractSummary.sql");
			Execute.EmbeddedScript("GetCustomerSummary.sql");
			Execute.EmbeddedScript("GetOpportunitySummary.sql");
			// GetTasksByChangedTasks.sql runs again in migration 20220621212030080, so both
			// versions execute the same embedded file on a fresh database.
			Execute.EmbeddedScript("GetTasksByChangedTasks.sql");
		}
	}
}
