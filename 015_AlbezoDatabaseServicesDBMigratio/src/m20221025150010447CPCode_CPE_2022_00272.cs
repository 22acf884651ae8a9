/*
 * Runs CheckProjectTeamRequest.sql again, the same embedded resource as migration
 * 20220930191331990. Down throws NotImplementedException.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
	[Tags("CPCode")]
	[Migration(20221025150010447)]
	public class m20221025150010447CPCode_CPE_2022_00272 : Migration
	{
		#region Override public methods

		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			Execute.EmbeddedScript("CheckProjectTeamRequest.sql");
		}

		#endregion
	} //Migration Class
} //Namespace
