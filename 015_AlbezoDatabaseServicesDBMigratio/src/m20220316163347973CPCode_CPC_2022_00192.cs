/*
 * Runs four embedded scripts in the listed order, starting with ~PPW_RollupProject.sql and ending
 * with SaveProjectTeam.sql. Down throws, so rollback is unsupported.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
	[Tags("CPCode")]
	[Migration(20220316163347973)]
	public class m20220316163347973CPCode_CPC_2022_00192 : Migration
	{
		#region Override public methods

		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			Execute.EmbeddedScript("~PPW_RollupProject.sql");
			Execute.EmbeddedScript("UpdateProjectTeamDemand.sql");
			Execute.EmbeddedScript("SaveProjectTeamDailyDistribution.sql");
			Execute.EmbeddedScript("SaveProjectTeam.sql");
		}

		#endregion
	} //Migration Class
} //Namespace
