/*
 * Applies COM_SubmitTime.sql and then ProcessCheckTaskChanges.sql from the assembly's embedded
 * resources as one CPCode-tagged migration.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.Migrations
{
	// To read more about Fluent Migrator, visit https://fluentmigrator.github.io/articles/index.html
	[Tags("CPCode")]
	[Migration(20220720171003520)]
	public class m20220720171003520CFMigration : FluentMigrator.Migration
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
			Execute.EmbeddedScript("COM_SubmitTime.sql");
			Execute.EmbeddedScript("ProcessCheckTaskChanges.sql");
		}
	}
}
