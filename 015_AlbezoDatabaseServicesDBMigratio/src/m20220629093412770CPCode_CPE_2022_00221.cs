/*
 * Runs the embedded ProcessCheckTaskChanges.sql script when applied. Down throws
 * NotImplementedException, so reverting is not supported.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
	[Tags("CPCode")]
	[Migration(20220629093412770)]
	public class m20220629093412770CPCode_CPE_2022_00221 : Migration
	{
		#region Override public methods

		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			Execute.EmbeddedScript("ProcessCheckTaskChanges.sql");
		}

		#endregion
	} //Migration Class
} //Namespace
