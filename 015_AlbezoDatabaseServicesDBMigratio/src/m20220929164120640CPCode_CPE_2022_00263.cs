/*
 * Runs the single embedded script ~PPW_PreserveEffortDistributions.sql, tilde included. Down
 * throws, so it has no rollback.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
	[Tags("CPCode")]
	[Migration(20220929164120640)]
	public class m20220929164120640CPCode_CPE_2022_00263 : Migration
	{
		#region Override public methods

		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			Execute.EmbeddedScript("~PPW_PreserveEffortDistributions.sql");
		}

		#endregion
	} //Migration Class
} //Namespace
