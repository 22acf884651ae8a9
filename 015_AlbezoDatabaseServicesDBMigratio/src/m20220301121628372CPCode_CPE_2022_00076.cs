/*
 * Runs BU_GetActFsServices.sql and then BU_ReplacePastWithActuals.sql from embedded resources.
 * Down throws, so it cannot be reverted.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
	[Tags("CPCode")]
	[Migration(20220301121628372)]
	public class m20220301121628372CPCode_CPE_2022_00076 : Migration
	{
		#region Override public methods

		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			Execute.EmbeddedScript("BU_GetActFsServices.sql");
			Execute.EmbeddedScript("BU_ReplacePastWithActuals.sql");
		}

		#endregion
	} //Migration Class
} //Namespace
