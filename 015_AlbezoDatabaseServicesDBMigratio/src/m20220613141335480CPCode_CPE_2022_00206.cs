/*
 * Runs the single embedded script ~PPW_CalculateEffortDistributions.sql, tilde included. Down
 * throws, so it has no rollback.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
	[Tags("CPCode")]
	[Migration(20220613141335480)]
	public class m20220613141335480CPCode_CPE_2022_00206 : Migration
	{
		#region Override public methods

		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			Execute.EmbeddedScript("~PPW_CalculateEffortDistributions.sql");
		}

		#endregion
	} //Migration Class
} //Namespace
