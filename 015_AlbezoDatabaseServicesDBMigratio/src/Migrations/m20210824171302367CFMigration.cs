/*
 * Applies five embedded SQL scripts in the listed order under the CPCode tag. Down throws, so the
 * runner cannot roll this version back.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.Migrations
{
	// To read more about Fluent Migrator, visit https://fluentmigrator.github.io/articles/index.html
	[Tags("CPCode")]
	[Migration(20210824171302367)]
	public class m20210824171302367CFMigration : FluentMigrator.Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// CheckProjectTeamRequest.sql runs again from the same resource in migration
			// 20221024173243687.
			Execute.EmbeddedScript("CheckProjectTeamRequest.sql");
			Execute.EmbeddedScript("BalanceProjectTeamDemand.sql");
			Execute.EmbeddedScript("WFCALC_Approve.sql");
			Execute.EmbeddedScript("WFCALC_Assign.sql");
			Execute.EmbeddedScript("~PPW_ValidateChanges.sql");
		}
    }
}
