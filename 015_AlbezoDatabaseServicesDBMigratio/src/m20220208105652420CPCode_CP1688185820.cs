/*
 * Runs the two embedded scripts named in Up, in that order. Down throws NotImplementedException.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
	[Tags("CPCode")]
	[Migration(20220208105652420)]
	public class m20220208105652420CPCode_CP1688185820 : Migration
	{
		#region Override public methods

		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// The leading tilde is passed as part of the name and has to match the embedded
			// resource.
			Execute.EmbeddedScript("~PPW_CalculateEffortDistributionAfterReplace.sql");
			Execute.EmbeddedScript("~PPW_ReplacePlannedWithActuals.sql");
		}

		#endregion
	} //Migration Class
} //Namespace
