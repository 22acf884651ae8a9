/*
 * Applies four embedded SQL scripts in the listed order under the CPCode tag, and Down throws.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.Migrations
{
	// To read more about Fluent Migrator, visit https://fluentmigrator.github.io/articles/index.html
	[Tags("CPCode")]
	[Migration(20220621212030080)]
	public class m20220621212030080CFMigration : FluentMigrator.Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// This is the same resource as in migration 20220422111116063, run again here after
			// that lower version.
			Execute.EmbeddedScript("GetTasksByChangedTasks.sql");
			Execute.EmbeddedScript("~PPW_ValidateDeletion.sql");
			Execute.EmbeddedScript("~PPW_CalculateEffortDistributions.sql");
			Execute.EmbeddedScript("PPW_LockTasks.sql");
		}
	}
}
