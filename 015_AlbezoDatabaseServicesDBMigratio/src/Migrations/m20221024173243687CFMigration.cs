/*
 * Applies three embedded SQL scripts in the listed order under the CPCode tag, and Down throws
 * NotImplementedException.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.Migrations
{
	// To read more about Fluent Migrator, visit https://fluentmigrator.github.io/articles/index.html
	[Tags("CPCode")]
	[Migration(20221024173243687)]
	public class m20221024173243687CFMigration : FluentMigrator.Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			Execute.EmbeddedScript("~PPW_RecalculatePastWithActuals.sql");
			// This script and GetResourcesCentralTimeExpense.sql also appear in the lower versions
			// 20210824171302367 and 20220810123959670, so these calls run them again.
			Execute.EmbeddedScript("CheckProjectTeamRequest.sql");
			Execute.EmbeddedScript("GetResourcesCentralTimeExpense.sql");
		}
	}
}
