/*
 * Executes SQL built from MigrationHelper.PageContentTemplate for entry E 99262, and Down throws.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.PageContent
{
	// To read more about Fluent Migrator, visit https://fluentmigrator.github.io/articles/index.html

	[Tags("CPScript")]
	[Migration(20220922164706647)]
	public class mPCID_E99262 : FluentMigrator.Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// Its version is below those of E99259 and E99258, so it runs before them, and both
			// text slots get the same literal.
			Execute.Sql(String.Format(MigrationHelper.PageContentTemplate, "E", 99262, "USA", 10, "N'AlbeZo'", "N'AlbeZo'", "Enterprise Home Page. About dialog. Name of application"));
		}
	}
}
