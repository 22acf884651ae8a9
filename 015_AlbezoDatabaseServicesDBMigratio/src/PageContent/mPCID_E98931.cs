/*
 * Executes SQL built from MigrationHelper.PageContentTemplate for entry E 98931, and Down throws.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.PageContent
{
	// To read more about Fluent Migrator, visit https://fluentmigrator.github.io/articles/index.html

	[Tags("CPScript")]
	[Migration(20211208120134934)]
	public class mPCID_E98931 : FluentMigrator.Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// The sixth argument is the bare keyword null, so that slot gets NULL rather than a
			// copy of the text.
			Execute.Sql(String.Format(MigrationHelper.PageContentTemplate, "E", 98931, "USA", 24, "N'Scheduling'", "null", "Menu option - [Resource] Scheduling"));
		}
	}
}
