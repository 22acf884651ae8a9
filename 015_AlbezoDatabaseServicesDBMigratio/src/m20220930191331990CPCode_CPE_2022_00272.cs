/*
 * Runs CheckProjectTeamRequest.sql and then ~PPW_RecalculatePastWithActuals.sql. Migration
 * 20221025150010447 runs the first resource name again. Down throws.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
	[Tags("CPCode")]
	[Migration(20220930191331990)]
	public class m20220930191331990CPCode_CPE_2022_00272 : Migration
	{
		#region Override public methods

		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			Execute.EmbeddedScript("CheckProjectTeamRequest.sql");
			Execute.EmbeddedScript("~PPW_RecalculatePastWithActuals.sql");
		}

		#endregion
	} //Migration Class
} //Namespace
